/*
 * Marks a Mobile as a player, so skill tests register usage.
 */
using System;

namespace SkillSystem
{
	public class Player : Mobile
	{
		public override Boolean IsPlayer()
		{
			return true;
		}

		public Player()
			: base()
		{
		}
	}
}
