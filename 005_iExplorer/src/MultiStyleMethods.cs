/*
 * Copies everything from one WPF style into another, so several styles can be combined into one.
 * The second style's BasedOn chain is merged first, then its own setters, triggers and resources.
 * Its target type is adopted when it is more derived.
 */
using System;

namespace iExplorer
{
	public static class MultiStyleMethods
	{
		public static void Merge(this System.Windows.Style style1, System.Windows.Style style2)
		{
			if (style1 == null)
			{
				throw new ArgumentNullException("style1");
			}
			if (style2 == null)
			{
				throw new ArgumentNullException("style2");
			}

			// The target type is only narrowed, never widened: a Button style merged into a
			// Control style makes the result target Button, but the reverse leaves it unchanged.
			if (style1.TargetType.IsAssignableFrom(style2.TargetType))
			{
				style1.TargetType = style2.TargetType;
			}

			if (style2.BasedOn != null)
			{
				// Base styles are merged first, so the second style's own setters are added after
				// the inherited ones.
				Merge(style1, style2.BasedOn);
			}

			foreach (var setter in style2.Setters)
			{
				style1.Setters.Add(setter);
			}
			foreach (var trigger in style2.Triggers)
			{
				style1.Triggers.Add(trigger);
			}
			foreach (var key in style2.Resources.Keys)
			{
				style1.Resources[key] = style2.Resources[key];
			}
		}
	}
}
