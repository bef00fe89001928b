/*
 * Builds places, transitions, arcs and selections for the editor tests. Each node constructor
 * takes the net, so creating a node also puts it into that net. Flow picks the arc kind from which
 * end is the transition.
 */
using System.Drawing;
using System.Linq;
using PNML;

/// <summary>Small nets for the editor tests.</summary>
static class Nets
{
    public static PNMLPlace Place(PNMLNet net, int x, int y, int tokens = 0)
    {
        var p = new PNMLPlace(false, false, new Point(x, y), PNMLNode.DefaultSize, net);
        // Each token is a new PNMLTokenContent, so tokens = 2 gives a marking count of 2.
        for (int i = 0; i < tokens; i++) p.Marking.Add(new PNMLTokenContent());
        return p;
    }

    public static PNMLTransition Trans(PNMLNet net, int x, int y)
    {
        return new PNMLTransition(false, new Point(x, y), PNMLNode.DefaultSize, net);
    }

    /// <summary>An arc carrying tokens from one node to the other.</summary>
    public static PNMLTransPlaceArc Flow(PNMLNode from, PNMLNode to)
    {
        var t = from as PNMLTransition;
        // A transition source gives an outflow arc. Otherwise `from` is taken as the place and
        // `to` must be a transition, or the cast throws InvalidCastException.
        return t != null ? new PNMLTransPlaceArc("outflow", t, (PNMLRefOrPlace) to)
                         : new PNMLTransPlaceArc("inflow", (PNMLTransition) to, (PNMLRefOrPlace) from);
    }

    public static IPNMLSelection Sel(PNMLNet net, params PNMLNetElement[] elems)
    {
        var s = new PNMLSelection(net);
        foreach (var e in elems) s.Add(e);
        return s;
    }

    public static IPNMLSelection All(PNMLNet net)
    {
        return net.ContentAsSelection;
    }

    public static int Count<T>(PNMLNet net)
    {
        // Counts every top-level element of type T in the net's content.
        return ((PNMLSelection) net.ContentAsSelection).OfType<T>().Count();
    }
}
