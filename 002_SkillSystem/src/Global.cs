using System;

namespace SkillSystem
{
	public static class Global
	{
		public static SkillManager Skills = new SkillManager();
		// The emulated server's tick count.
		public static UInt32 ServerLoop_TickCount;
		// The stat total at which stats stop rising.
		public static Int32 StatCurve;
		// The skill level at which the advance-rate curve ends.
		public static Int32 SkillCurve;

		public static void InitStatCurve(Int32 NewStatCurve)
		{
			StatCurve = NewStatCurve;
		}

		public static void InitSkillCurve(Int32 NewSkillCurve)
		{
			SkillCurve = NewSkillCurve;
		}
	}
}
