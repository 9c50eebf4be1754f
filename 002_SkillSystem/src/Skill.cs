/*
 * Holds one skill's settings as plain properties; SkillManager interpolates the advance rate from
 * AdvRateA, AdvRateB and AdvRateC by base level, and counts each registered use in Usage.
 */
using System;

namespace SkillSystem
{
	// One record of the skills file.
	public class Skill
	{
		public string Name { get; set; }
		public Int32 Strength { get; set; }
		public Int32 Dexterity { get; set; }
		public Int32 Intelligence { get; set; }
		public Int32 StrReq { get; set; }
		public Int32 DexReq { get; set; }
		public Int32 IntReq { get; set; }
		public Int32 AdvRateA { get; set; }
		public Int32 AdvRateB { get; set; }
		public Int32 AdvRateC { get; set; }
		public Int32 SkillStat { get; set; }
		public Boolean CanUse { get; set; }
		public Int32 SkillWeight { get; set; }
		public string Script { get; set; }
		public Int32 Version { get; set; }
		// How often players have used the skill.
		public Int32 Usage { get; set; }
	}
}
