/*
 * Base type whose virtual checks answer false until a subtype overrides them.
 */
using System;

namespace SkillSystem
{
	public class DynamicItem
	{
		public virtual Boolean IsPlayer()
		{
			return false;
		}

		public virtual Boolean IsHuman()
		{
			return false;
		}
	}
}
