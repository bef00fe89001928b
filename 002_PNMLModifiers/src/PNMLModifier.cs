/*
 * Base of all modifiers. Execute runs Apply on a clone of the given selection and returns that
 * clone. All modifiers share one static random generator.
 */
using PNML;
using PNMLUtilities;
using PNMLProperties;
using PNMLModifiers.Collections;

namespace PNMLModifiers {
	public abstract class PNMLModifier:IPNMLModifier,IPNMLProperty{
		private static Uniform01RandomGenerator _rndGen=new Uniform01RandomGenerator();
		protected static  IUniform01RandomGenerator rndGen {get{return _rndGen;}}
		public abstract bool Applies(IPNMLSelectionRO sel);
		public abstract void Apply(IPNMLSelection sel);
		public IPNMLSelection Execute(IPNMLSelectionRO sel){
			IPNMLSelection c=sel.Clone();
			Apply(c);return c;
		}
	}
}
