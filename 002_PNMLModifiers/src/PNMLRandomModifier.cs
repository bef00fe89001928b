/*
 * Wraps a group of modifiers and runs one member, picked at random from those whose Applies check
 * passes for the selection.
 */
using PNML;
using PNMLModifiers.Collections;


namespace PNMLModifiers
{
	// Defines a random choice among modifiers
	public class PNMLRandomModifier : PNMLCompositeModifier
	{
		public PNMLRandomModifier(IPNMLModifier[] members) : base(members)
		{}
		public override bool Applies(IPNMLSelectionRO sel)
		{
			foreach (IPNMLModifier iMod in Members)
				if (iMod.Applies(sel))
					return true;
			return false;
		}

		public override void Apply(IPNMLSelection sel)
		{
			PNMLIModifiers appliedMods = new PNMLIModifiers();
			foreach (IPNMLModifier iMod in Members)
				if (iMod.Applies(sel))
					appliedMods.Add(iMod);
			// If no member applies, Apply returns without changing the selection, so Any is never
			// called on an empty set.
			if (appliedMods.IsEmpty()) return;
			IPNMLModifier chosenMod = appliedMods.Any(PNMLModifier.rndGen);
			chosenMod.Apply(sel);
		}
	}
}
