/*
 * Two modifiers that ignore what is selected: one does nothing and reports a fixed applicability,
 * the other builds a minimal workflow, a source and a sink place joined through Connect, and puts
 * one token on the source.
 */
using System.Drawing;

using PNML;
using PNML.Collections;

namespace PNMLModifiers
{
    public class PNMLNonModifier : PNMLModifier
    {
        private bool _applies;

        public PNMLNonModifier(bool applies)
        {
            _applies = applies;
        }

        public override bool Applies(IPNMLSelectionRO sel)
        {
            return _applies;
        }

        public override void Apply(IPNMLSelection sel)
        {
            // no effect
        }
    }

    public class PNMLTrivialPWorkflowWithToken : PNMLModifier
    {
        public override bool Applies(IPNMLSelectionRO sel)
        {
            return true;
        }

        public override void Apply(IPNMLSelection sel)
        {
            PNMLNet net = sel.Net;
            // Without a net, a new PNMLDocument hosts the two places, while sel.Net itself is not
            // reassigned.
            if(sel.Net == null)
                net = new PNMLDocument();

            PNMLPlace source = new PNMLPlace(false, false, Point.Empty, PNMLRefOrPlace.DefaultSize, net);
            PNMLPlace sink = new PNMLPlace(false, false, Point.Empty, PNMLRefOrPlace.DefaultSize, net);
            sel.Add(source);
            sel.Add(sink);
            sel.AddRange( PNML.Connecting.Connect(source, sink, "inflow"));
            source.Marking.Add(new PNMLTokenContent());
        }
    }
}
