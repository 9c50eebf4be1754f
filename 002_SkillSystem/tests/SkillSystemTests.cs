/*
 * Exercises the skill registry, the advance-rate curve, displayed skill and success chance,
 * learning by use, and the hit point, fatigue and mana pools, all through the shared static Global
 * state. The constructor resets that state before each test, since xUnit builds a new class
 * instance per test, so every test starts from skill 0 alone with curves 225 and 1000.
 */
using System;
using SkillSystem;
using Xunit;

// Global is static, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SkillSystem.Tests
{
	public class SkillSystemTests
	{
		// Loads one skill as the window does, with the curves of a skills file's header.
		public SkillSystemTests()
		{
			Global.Skills.Clear();
			Global.ServerLoop_TickCount = 0;
			Global.InitStatCurve(225);
			Global.InitSkillCurve(1000);
			// With the skill curve at 1000, skill 0's rate falls from 4000 at base 0 to 2000 at
			// base 500 and to 1000 at base 1000 and above.
			Global.Skills.AddSkill(new Skill { Name = "Swordsmanship", Strength = 6, Dexterity = 3, Intelligence = 1, SkillStat = 20, AdvRateA = 4000, AdvRateB = 2000, AdvRateC = 1000, CanUse = true });
		}

		[Fact]
		public void RegistryNumbersSkillsByPositionAndCurvesTheAdvanceRate()
		{
			Global.Skills.AddSkill(new Skill { Name = "Archery", AdvRateA = 5000, AdvRateB = 2500, AdvRateC = 1000 });
			Assert.Equal(2, Global.Skills.Count);
			Assert.Equal("Archery", Global.Skills.GetSkillObject(1).Name);
			Assert.Equal(4000, Global.Skills.GetSkillAdvRate(0, 0));
			// Below half the curve: 4000 + (2000 - 4000) * 250 / 500 = 3000.
			Assert.Equal(3000, Global.Skills.GetSkillAdvRate(0, 250));
			Assert.Equal(2000, Global.Skills.GetSkillAdvRate(0, 500));
			// Above half: 2000 + (1000 - 2000) * (750 - 500) / (1000 - 500) = 1500.
			Assert.Equal(1500, Global.Skills.GetSkillAdvRate(0, 750));
			Assert.Equal(1000, Global.Skills.GetSkillAdvRate(0, 1000));
			Assert.Equal(1000, Global.Skills.GetSkillAdvRate(0, 1200));

			// A number past the list is no skill: a Player's calls on it do nothing.
			Player User = new Player();
			// Both bounds are checked: -1 and Count are each outside the list.
			Assert.False(Global.Skills.IsSkillEnabled(2));
			Assert.False(Global.Skills.IsSkillEnabled(-1));
			Assert.Equal(0, User.TestSkill(2, 0, 0));
			Assert.Equal(0, User.SetSkillLevel(2, 500));
			Assert.Equal(0, User.GetBaseSkill(2));
		}

		[Fact]
		public void DisplayedSkillAndSuccessChanceFollowStatsAndModdedBase()
		{
			Mobile Target = new Mobile();
			Target.SetRealStat(0, 50);
			Target.SetRealStat(1, 40);
			Target.SetRealStat(2, 30);
			Target.SetSkillLevel(0, 500);
			Target.SetSkillMod(0, 100);
			// Stats give (50 * 6 + 40 * 3 + 30 * 1) * (100 - 20) / 1000 = 36, and the modded base 600
			// gives the rest: (1000 - 36) * 600 / 1000 = 578.
			Assert.Equal(614, Target.GetSkillLevelReal(0, 0));
			// The expected chance works out to 414 * 2 + 500 = 1328.
			Assert.Equal((614 - 200) * 100 / 50 + 500, Target.GetSkillSuccessChance(0, 200, 50));
		}

		[Fact]
		public void PlayerUsingASkillLearnsItAndRaisesStatsUpToTheStatCurve()
		{
			// A stat curve of 10 with every stat weight at 10 lets 1000 uses push the stats to the
			// cap, which the sum check below verifies.
			Global.InitStatCurve(10);
			Global.Skills.GetSkillObject(0).Strength = 10;
			Global.Skills.GetSkillObject(0).Dexterity = 10;
			Global.Skills.GetSkillObject(0).Intelligence = 10;
			Player User = new Player();
			for (Int32 i = 0; i < 1000; i++) {
				// The tick count stays 0 here, so all 1000 uses fall on the same tick.
				User.TestSkill(0, 0, 0);
			}
			Assert.True(User.GetBaseSkill(0) > 100);
			Assert.Equal(1000, Global.Skills.GetSkillObject(0).Usage);
			Assert.Equal(10, User.Str + User.Dex + User.Int);

			// A plain Mobile's use leaves Usage unchanged.
			new Mobile().TestSkill(0, 0, 0);
			Assert.Equal(1000, Global.Skills.GetSkillObject(0).Usage);
		}

		[Fact]
		public void PlayerUsingASkillEveryTwentyTicksLearnsFromMostUses()
		{
			Player User = new Player();
			Int32 Learned = 0;
			for (Int32 i = 0; i < 20; i++) {
				// Advancing the tick by 20 before each use spaces the uses out; the check allows
				// up to five uses without a gain.
				Global.ServerLoop_TickCount += 20;
				Int32 PreviousBase = User.GetBaseSkill(0);
				User.TestSkill(0, 0, 0);
				if (User.GetBaseSkill(0) > PreviousBase) { Learned++; }
			}
			Assert.True(Learned >= 15, "learned from " + Learned + " of 20 uses");
		}

		[Fact]
		public void TestAndLearnSkillLearnsAlwaysUnlessSuccessIsCertain()
		{
			Player User = new Player();
			// Success chance 500: the gain is 500 * 4000 / 1000 = 2000 thousandths, so 2 points.
			User.TestAndLearnSkill(0, 0, 100, true, 100, 1);
			Assert.Equal(2, User.GetBaseSkill(0));
			Assert.Equal(1, Global.Skills.GetSkillObject(0).Usage);

			// Success chance 4 * 100 / 1 + 500 = 900: 100 * 4000 / 1000 = 400 thousandths give a
			// point 400 times in 1000.
			Int32 Learned = 0;
			for (Int32 i = 0; i < 100; i++) {
				Player Learner = new Player();
				Learner.TestAndLearnSkill(0, -4, 1, true, 100, 1);
				Learned += Learner.GetBaseSkill(0);
			}
			// Each learner starts at base 0, so the sum counts how many of 100 gained a point; the
			// range rules out none and all.
			Assert.InRange(Learned, 1, 99);

			// Success chance (0 + 5) * 100 / 1 + 500 = 1000 leaves nothing to learn.
			Player Master = new Player();
			Master.TestAndLearnSkill(0, -5, 1, true, 100, 1);
			Assert.Equal(0, Master.GetBaseSkill(0));
		}

		[Fact]
		public void PoolsFollowTheirStats()
		{
			Mobile Target = new Mobile();
			Target.SetRealStat(0, 50);
			Target.SetRealStat(1, 40);
			Target.SetRealStat(2, 30);
			Target.SetCurHP(20, 0);
			// Max HP reads as Str, 50, then 60 once Str is raised.
			Assert.Equal(50, Target.GetMaxHP());
			Target.SetRealStat(0, 60);
			Assert.Equal(60, Target.GetMaxHP());
			// Asking for 1000 returns the clamped value, 60.
			Assert.Equal(60, Target.SetCurHP(1000, 0));
			// The call returns the change, -10, and max then reads 60 - 10 = 50.
			Assert.Equal(-10, Target.ModifyMaxHP(-10));
			Assert.Equal(50, Target.GetMaxHP());
			// Fatigue and mana clamp to Dex 40 and Int 30.
			Assert.Equal(40, Target.SetCurFatigue(1000));
			Assert.Equal(30, Target.SetCurMana(1000));
		}
	}
}
