/*
 * Wraps another manager and runs its commands on the nets inside each selected page as well as on
 * the selection itself. The class adds nothing to its own tables. Commands are looked up in the
 * wrapped manager, while HoldsOn is not overridden and reads only this object's property table.
 */
using PNML;
using PNML.Collections;

namespace PNMLManagers
{
    public class PNMLRecursiveNetManager : PNMLNetManager
    {
        private PNMLNetManager _mgr;

        public PNMLRecursiveNetManager(PNMLNetManager mgr)
        {
            _mgr = mgr;
        }

        /// <summary>
        /// True if the command applies to any net nested in a selected page, or else to the
        /// selection itself, the two that Apply runs it on.
        /// </summary>
        public override bool this[string name, IPNMLSelection sel]
        {
            get
            {
                if (_mgr == null)
                {
                    return false;
                }
                // Iterates a clone of the selection and returns true at the first nested net where
                // the command applies.
                foreach (PNMLNetElement item in sel.Clone())
                {
                    if (item is PNMLPage)
                    {
                        foreach (PNMLNet net in ((PNMLPage) item).net.AllNets())
                        {
                            if (_mgr[name, net.ContentAsSelection])
                            {
                                return true;
                            }
                        }
                    }
                }
                return _mgr[name, sel];
            }
        }

        public override void Apply(string name, IPNMLSelection sel)
        {
            if (_mgr == null)
            {
                return;
            }
            // Nested nets are handled before the outer selection. Each one goes through the
            // wrapped manager's Apply, which skips any net where the command does not apply.
            foreach (PNMLNetElement item in sel.Clone())
            {
                if (item is PNMLPage)
                {
                    foreach (PNMLNet net in ((PNMLPage) item).net.AllNets())
                    {
                        _mgr.Apply(name, net.ContentAsSelection);
                    }
                }
            }
            _mgr.Apply(name, sel);
        }
    }
}
