using PNML;
using PNMLProperties;

namespace PNMLModifiers
{
    /// <summary>
    /// Keeps applying members until the property holds or no member can apply.
    /// </summary>
    public class PNMLUntilPropertyHolds : PNMLCompositeModifier
    {
        IPNMLProperty _property;

        public PNMLUntilPropertyHolds(IPNMLProperty prop, IPNMLModifier[] members) : base(members) {
			_property = prop;
		}

		public override bool Applies(IPNMLSelectionRO sel)
		{
			if (_property.Applies(sel)) return false; //does property hold?
			//property doesn't hold
			foreach (IPNMLModifier m in Members) if (m.Applies(sel)) return true;//is some member applicable?
			return false;
		}

		public override void Apply(IPNMLSelection sel)
		{
			// If members keep applying without the property ever holding, this loop does not end.
			while (Applies(sel))
				foreach (IPNMLModifier m in Members)
					if (m.Applies(sel)) m.Apply(sel);//does keep on applying applicable modifiers
		}    
    }
}
