/*
 * Models a creature's three base stats and their modifiers, its HP, mana and fatigue pools, and
 * its level and modifier for each of 50 skill slots. A change to a real stat or stat modifier at
 * index 0, 1 or 2 moves max HP, fatigue or mana by the same amount. Skill tests roll per-mille
 * against an effective level that blends weighted stats with the modded skill level. After the
 * roll, LearnSkillInternal raises the level through GainSkill, and GainStatBySkill may raise stats
 * while their sum stays below Global.StatCurve. Per-skill Tasks and TaskPercentages track recent
 * use and damp learning from rapid repetition; disabled skills return 0 before any array is
 * touched.
 */
using System;
using System.Linq;

namespace SkillSystem
{
	public partial class Mobile : DynamicItem
	{
		// Fields
		private static Random Randomizer = new Random();
		protected string _Name;
		protected Int16 _Str;
		protected Int16 _Dex;
		protected Int16 _Int;
		protected Int16 _StrMod;
		protected Int16 _DexMod;
		protected Int16 _IntMod;
		protected Int16[] SkillMod;
		protected UInt16[] SkillLevel;
		/// <summary>
		/// Game tick of each skill's last use, where 0 means never used; TestSkillInternal measures
		/// decay of TaskPercentages from it.
		/// </summary>
		protected Int32[] Tasks;
		/// <summary>
		/// Per-skill repetition percentage, raised by one per test and capped at 100; the higher it
		/// is, the likelier TestSkillInternal skips learning.
		/// </summary>
		protected Byte[] TaskPercentages;
		protected Int32 MaxHP;
		protected Int32 CurHP;
		protected Int32 MaxMana;
		protected Int32 CurMana;
		protected Int32 MaxFatigue;
		protected Int32 CurFatigue;

		// This returns a random number from 0 to Max - 1.
		private static int Random(int Max)
		{
			return Randomizer.Next(Max);
		}

		public string Name
		{
			get
			{
				return _Name;
			}
			set
			{
				_Name = value;
			}
		}


		public Int16 Str
		{
			get
			{
				return _Str;
			}
			set
			{
				_Str = value;
			}
		}


		public Int16 Dex
		{
			get
			{
				return _Dex;
			}
			set
			{
				_Dex = value;
			}
		}


		public Int16 Int
		{
			get
			{
				return _Int;
			}
			set
			{
				_Int = value;
			}
		}


		public Int16 StrMod
		{
			get
			{
				return _StrMod;
			}
			set
			{
				_StrMod = value;
			}
		}


		public Int16 DexMod
		{
			get
			{
				return _DexMod;
			}
			set
			{
				_DexMod = value;
			}
		}


		public Int16 IntMod
		{
			get
			{
				return _IntMod;
			}
			set
			{
				_IntMod = value;
			}
		}


		public Int32 GetMaxHP()
		{
			return MaxHP;
		}


		public Int32 GetMaxFatigue()
		{
			return MaxFatigue;
		}


		public Int32 GetMaxMana()
		{
			return MaxMana;
		}


		public Int32 SetMaxHP(Int32 NewMaxHP)
		{
			// Negative values clamp to 0 and a stat packet is queued only when the stored value
			// really changed; CurHP is left as it is here.
			Int32 PreviousMaxHPValue = MaxHP;
			MaxHP = NewMaxHP;
			if (MaxHP < 0) { MaxHP = 0; }
			if (PreviousMaxHPValue != MaxHP) { QueueStatAttrPacket(0); }
			return MaxHP;
		}


		public Int32 SetMaxMana(Int32 NewMaxMana)
		{
			Int32 PreviousMaxManaValue = MaxMana;
			MaxMana = NewMaxMana;
			if (MaxMana < 0) { MaxMana = 0; }
			if (PreviousMaxManaValue != MaxMana) { QueueStatAttrPacket(1); }
			return MaxMana;
		}


		public Int32 SetMaxFatigue(Int32 NewMaxFatigue)
		{
			Int32 PreviousMaxFatigueValue = MaxFatigue;
			MaxFatigue = NewMaxFatigue;
			if (MaxFatigue < 0) { MaxFatigue = 0; }
			if (PreviousMaxFatigueValue != MaxFatigue) { QueueStatAttrPacket(2); }
			return MaxFatigue;
		}


		public Int32 GetCurHP()
		{
			return CurHP;
		}


		public Int32 GetCurFatigue()
		{
			return CurFatigue;
		}


		public Int32 GetCurMana()
		{
			return CurMana;
		}


		public Int32 SetCurHP(Int32 NewCurHP, Int32 UnknownAndUnused)
		{
			Int32 PreviousCurHPValue = CurHP;

			// Negatives become 0 before the cap, so the result always lies in 0..MaxHP, e.g. MaxHP
			// 30 and input 45 gives 30.
			if (NewCurHP < 0) { NewCurHP = 0; }
			CurHP = NewCurHP;
			if (CurHP > MaxHP) { CurHP = MaxHP; }
			if (PreviousCurHPValue != CurHP) { QueueStatAttrPacket(0); }
			return CurHP;
		}


		public Int32 SetCurFatigue(Int32 NewCurFatigue)
		{
			int PreviousCurFatigueValue = CurFatigue;
			// The cap comes first and the negative check tests the raw input, so with MaxFatigue
			// 50 an input of 80 gives 50 and -3 gives 0.
			CurFatigue = NewCurFatigue;
			if (CurFatigue > MaxFatigue) { CurFatigue = MaxFatigue; }
			if (NewCurFatigue < 0) { CurFatigue = 0; }
			if (PreviousCurFatigueValue != CurFatigue) { QueueStatAttrPacket(2); }
			return CurFatigue;
		}


		public Int32 SetCurMana(Int32 NewCurMana)
		{
			Int32 PreviousCurManaValue = CurMana;
			CurMana = NewCurMana;
			if (CurMana > MaxMana) { CurMana = MaxMana; }
			if (NewCurMana < 0) { CurMana = 0; }
			if (PreviousCurManaValue != CurMana) { QueueStatAttrPacket(1); }
			return CurMana;
		}


		public Int16 GetStat(Int32 StatIndex)
		{
			Int16 FinalStatValue;
			// A sum below 0 or above 65000 yields 0 rather than being clamped to the nearest
			// bound.
			Int32 Stat = GetRealStat(StatIndex) + GetStatMod(StatIndex);
			if (Stat < 0) { FinalStatValue = 0; }
			else  if (Stat > 65000) { FinalStatValue = 0; }
			else { FinalStatValue = (Int16)Stat; }
			return FinalStatValue;
		}


		public Int16 GetRealStat(Int32 StatIndex)
		{
			Int16 StatValue;
			switch (StatIndex)
			{
				case 0:
					StatValue = Str;
					break;
				case 1:
					StatValue = Dex;
					break;
				case 2:
					StatValue = Int;
					break;
				default:
					StatValue = 0;
					break;
			}
			return StatValue;
		}


		public Int16 SetRealStat(Int32 StatIndex, Int16 NewRealStatValue)
		{
			// The difference is taken before assignment, so raising Str from 40 to 45 adds 5 to
			// MaxHP; an index other than 0..2 changes nothing and returns 0.
			Int32 RealStatDiff = NewRealStatValue - GetRealStat(StatIndex);
			switch (StatIndex)
			{
				case 0:
					Str = NewRealStatValue;
					ModifyMaxHP(RealStatDiff);
					break;
				case 1:
					Dex = NewRealStatValue;
					ModifyMaxFatigue(RealStatDiff);
					break;
				case 2:
					Int = NewRealStatValue;
					ModifyMaxMana(RealStatDiff);
					break;
			}
			return GetRealStat(StatIndex);
		}


		public Int16 ModifyRealStat(Int32 StatIndex, Int16 RealStatModifier)
		{
			Int32 StatValue = GetRealStat(StatIndex);
			// Returns the change actually stored, read back through SetRealStat.
			return (Int16)(SetRealStat(StatIndex, (Int16)(StatValue + RealStatModifier)) - StatValue);
		}


		public Int16 GetStatMod(Int32 StatIndex)
		{
			Int16 StatModValue;
			switch (StatIndex)
			{
				case 0:
					StatModValue = StrMod;
					break;
				case 1:
					StatModValue = DexMod;
					break;
				case 2:
					StatModValue = IntMod;
					break;
				default:
					StatModValue = 0;
					break;
			}
			return StatModValue;
		}


		public Int16 ModifyStatMod(Int32 StatIndex, Int16 StatModModifier)
		{
			Int32 StatModValue = GetStatMod(StatIndex);
			return (Int16)(SetStatMod(StatIndex, (Int16)(StatModValue + StatModModifier)) - StatModValue);
		}


		public Int16 SetStatMod(Int32 StatIndex, Int16 NewStatModValue)
		{
			// Modifiers drive the pools exactly as real stats do: a DexMod change of -3 takes 3
			// from MaxFatigue.
			Int32 RealStatDiff = NewStatModValue - GetStatMod(StatIndex);
			switch (StatIndex)
			{
				case 0:
					StrMod = NewStatModValue;
					ModifyMaxHP(RealStatDiff);
					break;
				case 1:
					DexMod = NewStatModValue;
					ModifyMaxFatigue(RealStatDiff);
					break;
				case 2:
					IntMod = NewStatModValue;
					ModifyMaxMana(RealStatDiff);
					break;
			}
			return GetStatMod(StatIndex);
		}


		public Int32 ModifyMaxHP(Int32 ModifierMaxHP)
		{
			Int32 PreviousMaxHP = GetMaxHP();
			// Returns the applied change, which is smaller than requested when SetMaxHP clamps:
			// MaxHP 3 with modifier -10 ends at 0 and returns -3.
			return SetMaxHP(GetMaxHP() + ModifierMaxHP) - PreviousMaxHP;
		}


		public Int32 ModifyMaxFatigue(Int32 ModifierMaxFatigue)
		{
			Int32 PreviousMaxFatigue = GetMaxFatigue();
			return SetMaxFatigue(GetMaxFatigue() + ModifierMaxFatigue) - PreviousMaxFatigue;
		}


		public Int32 ModifyMaxMana(Int32 ModifierMaxMana)
		{
			Int32 PreviousMaxMana = GetMaxMana();
			return SetMaxMana(GetMaxMana() + ModifierMaxMana) - PreviousMaxMana;
		}


		public Int32 ModifySkillMod(sbyte SkillNumber, Int32 SkillModModifier)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			// No clamping here; the returned difference is computed in Int32 before the Int16
			// cast, and a skill-change packet follows.
			int PreviousSkillModValue = SkillMod[SkillNumber];
			int NewSkillModValue = PreviousSkillModValue + SkillModModifier;
			SkillMod[SkillNumber] = (Int16)NewSkillModValue;
			Global.Skills.SendSkillChangePacket(this, SkillNumber);
			return NewSkillModValue - PreviousSkillModValue;
		}


		public Int32 GainSkill(sbyte SkillNumber, Int32 SkillGain)
		{
			int NewSkillLevel;
			uint CurrentSkillLevel;

			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			// The sum is clamped to the UInt16 range and the applied gain returned, e.g. level
			// 65530 plus 10 stores 65535 and returns 5.
			CurrentSkillLevel = SkillLevel[SkillNumber];
			NewSkillLevel = (int)CurrentSkillLevel + SkillGain;
			if (NewSkillLevel < 0) { NewSkillLevel = 0; }
			if (NewSkillLevel > UInt16.MaxValue) { NewSkillLevel = UInt16.MaxValue; }
			SkillLevel[SkillNumber] = (ushort)NewSkillLevel;
			Global.Skills.SendSkillChangePacket(this, SkillNumber);
			return NewSkillLevel - (int)CurrentSkillLevel;
		}


		public Int32 SetSkillLevel(sbyte SkillNumber, Int32 NewSkillLevel)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			// Stores the value cast to ushort and, unlike GainSkill, sends no skill-change packet.
			SkillLevel[SkillNumber] = (ushort)NewSkillLevel;
			return SkillLevel[SkillNumber];
		}


		public Int16 SetSkillMod(sbyte SkillNumber, Int16 NewSkillModValue)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			SkillMod[SkillNumber] = NewSkillModValue;
			return SkillMod[SkillNumber];
		}


		public Int16 GetSkillMod(sbyte SkillNumber)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			return SkillMod[SkillNumber];
		}


		public Int32 GetModdedBaseSkill(sbyte SkillNumber)
		{
			Int32 ModdedSkillLevel;
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			// An out-of-range sum yields 0, so level 10 with modifier -20 reads as 0.
			ModdedSkillLevel = SkillLevel[SkillNumber] + SkillMod[SkillNumber];
			if (ModdedSkillLevel < 0 || ModdedSkillLevel > 65000) { ModdedSkillLevel = 0; }
			return ModdedSkillLevel;
		}


		public Int32 GetBaseSkill(sbyte SkillNumber)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			return SkillLevel[SkillNumber];
		}


		public Int32 GetSkillLevelReal(sbyte SkillNumber, Int32 Ignored_UseBaseSkillOrModdedBase)
		{
			Skill SkillObject = Global.Skills.GetSkillObject(SkillNumber);
			Int32 BaseSkill;
			if (Ignored_UseBaseSkillOrModdedBase != 0) {
				BaseSkill = GetBaseSkill(SkillNumber);
			} else {
				BaseSkill = GetModdedBaseSkill(SkillNumber);
			}
			// Weighted stat part scaled by (100 - SkillStat)/1000, then the modded level fills the
			// remaining share of 1000; e.g. Str 50, Strength weight 10, other weights 0, SkillStat
			// 0 gives 50, and modded level 600 gives 950*600/1000 = 570, returning 620.
			int StatAffectingSkillGain = (ushort)Str * SkillObject.Strength + (ushort)Dex * SkillObject.Dexterity + (ushort)Int * SkillObject.Intelligence;
			StatAffectingSkillGain = (100 - SkillObject.SkillStat) * StatAffectingSkillGain / 1000;
			int FinalSkillModBonus = (int)((uint)((1000 - StatAffectingSkillGain) * GetModdedBaseSkill(SkillNumber)) / 1000u);
			return FinalSkillModBonus + StatAffectingSkillGain;
		}


		public Int32 GetSkillLevelReal_UseIgnoredBaseSkill(sbyte SkillNumber)
		{
			return GetSkillLevelReal(SkillNumber, 1);
		}


		public Int32 GetSkillSuccessChance(sbyte SkillNumber, Int32 Diff, Int32 Focus)
		{
			// Per-mille chance centred on 500 when the effective level equals Diff; level 600,
			// Diff 400, Focus 100 gives 700. Focus 0 throws DivideByZeroException.
			return (GetSkillLevelReal(SkillNumber, 0) - Diff) * 100 / Focus + 500;
		}


		public Int32 TestSkill(sbyte SkillNumber, Int32 Unused1, Int32 Unused2)
		{
			Int32 FinalInverseDifficulty;
			Int32 GainFactor;

			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return 0;
			}

			// Only players register skill usage, and only when the GetFlag4000 check does not stop
			// the test first.
			if (IsPlayer()) {
				if (GetFlag4000()) {
					return 0;
				}

				Global.Skills.RegisterSkillUsage(SkillNumber);
			}

			// A positive result is the margin of success; a failed roll halves the gain factor,
			// e.g. level 620 against a roll of 700 gives -80 and factor 50.
			FinalInverseDifficulty = GetSkillLevelReal(SkillNumber, 0) - Random(1000);
			if (FinalInverseDifficulty < 0)
				GainFactor = 50;
			else
				GainFactor = 100;

			TestSkillInternal(SkillNumber, GainFactor, true);

			return FinalInverseDifficulty;
		}


		public Int32 TestAndLearnSkill(sbyte SkillNumber, Int32 Diff, Int32 Focus, Boolean LearnAlways, Int32 AdvRatePercentage, Int32 ChanceModifier)
		{
			Int32 SkillSuccessChance;
			Int32 FinalInverseDifficulty;

			if (IsPlayer() && GetFlag4000()) {
				return 0;
			}

			SkillSuccessChance = GetSkillSuccessChance(SkillNumber, Diff, Focus);

			// ChanceModifier 1 marks real use: it stamps the tick, registers usage and offers stat
			// gain scaled by AdvRate*AdvRatePercentage/10000.
			if (ChanceModifier == 1) {
				Tasks[SkillNumber] = (Int32)Global.ServerLoop_TickCount;

				if (IsPlayer()) {
					Global.Skills.RegisterSkillUsage(SkillNumber);
				}

				GainStatBySkill(SkillNumber, (Int32)((uint)(Global.Skills.GetSkillAdvRate(SkillNumber, GetBaseSkill(SkillNumber)) * AdvRatePercentage) / 10000u), 1);
			}

			// ChanceModifier divides the chance, so 700 with modifier 2 rolls against 350; a
			// modifier of 0 throws DivideByZeroException.
			FinalInverseDifficulty = SkillSuccessChance / ChanceModifier - Random(1000);
			GetDisplayDebugInfoFlag(SkillNumber);

			if (LearnAlways || FinalInverseDifficulty > 0) {
				// Lower success chance means more to learn; a chance of 1000 or more passes a
				// non-positive value, which LearnSkillInternal ignores.
				LearnSkillInternal(SkillNumber, 1000 - SkillSuccessChance, AdvRatePercentage);
				if (ChanceModifier == 1) {
					IsHuman();
				}
			}

			return FinalInverseDifficulty;
		}


		public void HandleWatchingSkill(sbyte SkillNumber, Int32 GainFactor)
		{
			if (IsPlayer() && GetFlag4000()) {
				return;
			}

			IsHuman();
		}


		private void LearnSkillInternal(sbyte SkillNumber, Int32 Chance, Int32 AdvRatePercentage)
		{
			Int32 SkillGain;

			// Non-positive chance teaches nothing, and the cap keeps the per-mille scale.
			if (Chance <= 0) { return; }
			if (Chance > 1000) { Chance = 1000; }
			if (IsPlayer() && GetFlag4000()) {
				return;
			}

			// Uint division by 100 applies AdvRatePercentage as a percentage of the skill's
			// advancement rate at the current base level.
			Int32 TotalGain = (Int32)((uint)(Global.Skills.GetSkillAdvRate(SkillNumber, GetBaseSkill(SkillNumber)) * AdvRatePercentage) / 100u);

			GetDisplayDebugInfoFlag(SkillNumber);

			// Gain is computed in thousandths: the whole part is certain and the remainder is a
			// per-mille roll, so Chance 400 with TotalGain 3000 gives 1200, one point plus a 20%
			// chance of a second.
			Chance = Chance * TotalGain / 1000;
			SkillGain = Chance / 1000;
			if ((Chance % 1000) > (Random(1000))) { SkillGain = SkillGain + 1; }

			if (SkillGain > 0) {
				// Keeps the base level from passing 1000, e.g. base 998 with gain 5 becomes gain
				// 2.
				if (GetBaseSkill(SkillNumber) + SkillGain > 1000)
					SkillGain = 1000 - GetBaseSkill(SkillNumber);
				GainSkill(SkillNumber, SkillGain);
				Global.Skills.SendSkillChangePacket(this, SkillNumber);
			}
		}


		private void TestSkillInternal(sbyte SkillNumber, Int32 GainFactor, Boolean IsUsingSkill)
		{
			if (!Global.Skills.IsSkillEnabled(SkillNumber)) {
				return;
			}

			if (IsPlayer() && GetFlag4000()) {
				return;
			}

			// Decays the repetition percentage by elapsed ticks: never used or 900+ ticks ago
			// resets to 0, otherwise TimeDiff/15*100 is subtracted, so 40 with TimeDiff 3 loses
			// 20.
			if (Tasks[SkillNumber] == 0) {
				TaskPercentages[SkillNumber] = 0;
			} else {
				Int32 TimeDiff = (Int32)Global.ServerLoop_TickCount - Tasks[SkillNumber];
				if (TimeDiff >= 900) {
					TaskPercentages[SkillNumber] = 0;
				} else {
					Int32 TaskDecay = (Int32)(TimeDiff / 15d * 100d);
					if (TaskDecay >= TaskPercentages[SkillNumber]) {
						TaskPercentages[SkillNumber] = 0;
					} else {
						TaskPercentages[SkillNumber] = (Byte)(TaskPercentages[SkillNumber] - TaskDecay);
					}
				}
			}

			// Every test counts one repetition before the cap to 100 is applied.
			TaskPercentages[SkillNumber] = (Byte)(TaskPercentages[SkillNumber] + 1);

			if (IsUsingSkill) {
				Tasks[SkillNumber] = (Int32)Global.ServerLoop_TickCount;
			}

			if (TaskPercentages[SkillNumber] > 100) { TaskPercentages[SkillNumber] = 100; }

			// Percentage p skips learning with probability p/100; at 100 Random(100) never exceeds
			// it, so learning is always skipped.
			if (TaskPercentages[SkillNumber] > Random(100)) {
				return;
			}

			// Room left below 1000, scaled by GainFactor: effective level 620 with factor 50 gives
			// 190.
			Int32 LearnChance = (1000 - GetSkillLevelReal_UseIgnoredBaseSkill(SkillNumber)) * GainFactor / 100;

			GetDisplayDebugInfoFlag(SkillNumber);

			LearnSkillInternal(SkillNumber, LearnChance, 100);

			if (IsUsingSkill) {
				// Real use also offers a stat gain at half the gain factor.
				GainStatBySkill(SkillNumber, GainFactor / 2, 1);
				HandleWatchingSkill(SkillNumber, GainFactor);
			}
		}


		// Str, Dex and Int in turn may rise while their total is below the stat curve.
		private void GainStatBySkill(sbyte SkillNumber, Int32 AttrMod, Int32 MaximumStatGain)
		{
			Skill SkillObject = Global.Skills.GetSkillObject(SkillNumber);
			Int32[] StatOfSkill = { SkillObject.Strength, SkillObject.Dexterity, SkillObject.Intelligence };
			Int32[] StatReqOfSkill = { SkillObject.StrReq, SkillObject.DexReq, SkillObject.IntReq };
			// The loop stops as soon as Str+Dex+Int reaches the curve, so a gain to Str can
			// prevent Dex and Int from rolling.
			for (Int32 StatIndex = 0; StatIndex < 3 && Str + Dex + Int < Global.StatCurve; StatIndex++) {
				Int32 Chance = GetStatGainChance(MaximumStatGain, StatOfSkill[StatIndex], StatReqOfSkill[StatIndex], AttrMod, GetRealStat(StatIndex));
				if (Chance > Random(1000)) {
					ModifyRealStat(StatIndex, (Int16)MaximumStatGain);
				}
			}
		}


		private Int32 GetStatGainChance(Int32 MaximumStatGain, Int32 StatOfSkill, Int32 StatReqOfSkill, Int32 AttrMod, Int32 RealStat)
		{
			// For a positive gain the chance falls as the stat rises: stat 40, weight 10, AttrMod
			// 50 gives 60*10*50/1000 = 30, a 3% chance.
			if (MaximumStatGain > 0) { RealStat = 100 - RealStat; }
			return RealStat * StatOfSkill * AttrMod / 1000;
		}


		private Boolean GetFlag4000()
		{
			return false;
		}


		private Boolean GetDisplayDebugInfoFlag(sbyte SkillNumber)
		{
			return false;
		}


		private void QueueStatAttrPacket(Int32 StatIndex)
		{
		}


		public override Boolean IsHuman()
		{
			return true;
		}


		/// <summary>
		/// All four skill arrays hold 50 entries, so skill numbers must be 0..49; a negative sbyte
		/// or larger index throws IndexOutOfRangeException.
		/// </summary>
		public Mobile()
			: base()
		{
			this._Name = "Flobbitz";
			SkillMod = new Int16[50];
			SkillLevel = new UInt16[50];
			Tasks = new Int32[50];
			TaskPercentages = new Byte[50];
			for (uint i = 0; i < 50; i++) {
				SkillMod[i] = 0;
				SkillLevel[i] = 0;
				Tasks[i] = 0;
				// Tasks starts at 0, so the first TestSkillInternal resets this starting value to
				// 0 before counting.
				TaskPercentages[i] = 129;
			}
		}
	}
}
