using System;
using System.Collections.Generic;

namespace SkillSystem
{
	// The loaded skills in the order added; a skill's number is its position.
	public class SkillManager
	{
		private List<Skill> SkillList = new List<Skill>();

		public Int32 Count
		{
			get
			{
				return SkillList.Count;
			}
		}

		public void AddSkill(Skill NewSkill)
		{
			SkillList.Add(NewSkill);
		}

		public void Clear()
		{
			SkillList.Clear();
		}

		public Boolean IsSkillEnabled(Int32 SkillNumber)
		{
			return SkillNumber >= 0 && SkillNumber < SkillList.Count;
		}

		public Skill GetSkillObject(Int32 SkillNumber)
		{
			return SkillList[SkillNumber];
		}

		// Linear from AdvRateA at base 0 to AdvRateB at half the skill curve to AdvRateC at the
		// skill curve, and AdvRateC above it.
		public Int32 GetSkillAdvRate(Int32 SkillNumber, Int32 BaseSkill)
		{
			Skill SkillObject = GetSkillObject(SkillNumber);
			Int32 HalfCurve = Global.SkillCurve / 2;
			if (BaseSkill >= Global.SkillCurve) { return SkillObject.AdvRateC; }
			if (BaseSkill < HalfCurve) {
				return SkillObject.AdvRateA + (SkillObject.AdvRateB - SkillObject.AdvRateA) * BaseSkill / HalfCurve;
			}
			return SkillObject.AdvRateB + (SkillObject.AdvRateC - SkillObject.AdvRateB) * (BaseSkill - HalfCurve) / (Global.SkillCurve - HalfCurve);
		}

		public void RegisterSkillUsage(Int32 SkillNumber)
		{
			GetSkillObject(SkillNumber).Usage++;
		}

		// This program has no client to send the change to.
		public void SendSkillChangePacket(Mobile Target, Int32 SkillNumber)
		{
		}
	}
}
