/*
 * Runs each command and property of PNMLEditor by its registered name on small nets built with the
 * Nets helpers. The indexer tells whether a command applies to a selection, Apply runs it and
 * HoldsOn tests a property. Most tests share a default editor. Tests that need a primary element,
 * pointer, support point or segment use live(), whose providers read this class's fields on each
 * call, so changing a field affects the next Apply. xUnit creates a new instance for each test, so
 * these fields never carry over between tests.
 */
using System.Collections;
using System.Drawing;
using System.Linq;
using System.Reflection;
using PNML;
using PNMLManagers;
using Xunit;
using static Nets;

/// <summary>Every job of the editor, run by the name it is registered under.</summary>
public class EditorTests
{
    readonly PNMLEditor editor = new PNMLEditor();

    /// <summary>
    /// Null until a test sets it, so live() starts with no primary element.
    /// </summary>
    PNMLNetElement primary;
    Point pointer;
    int supportPoint;
    /// <summary>
    /// Starts at -1, which gives "add point" no segment to add to.
    /// </summary>
    int segment = -1;

    /// <summary>An editor whose providers answer from this test's fields.</summary>
    PNMLEditor live()
    {
        // Lambdas rather than values, so each command reads the field's current value at the time
        // it runs.
        return new PNMLEditor(() => primary, () => pointer, arc => supportPoint, (arc, pt) => segment,
            () => new Drawing.Grid(Size.Empty, new Size(20, 20), new Size(20, 20)), () => global::Drawing.HitTesting.RectangleHit.CenterTick);
    }

    static string[] tableOf(PNMLNetManager m, string field)
    {
        // The private Hashtable is read by reflection. If the field is renamed, GetField returns
        // null and the test fails with a NullReferenceException.
        var table = (Hashtable) typeof(PNMLNetManager).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(m);
        // Sorting the keys makes the comparison independent of the Hashtable's order.
        return table.Keys.Cast<string>().OrderBy(k => k).ToArray();
    }

    [Fact]
    public void EveryCommandAndPropertyIsRegistered()
    {
        var commands = new[] {"halign", "valign", "hdistr", "vdistr", "springstep", "select all", "clear selection", "delete",
            "hflip", "vflip", "lrotate", "rrotate", "snap nodes", "snap arcs", "snap", "unoverlap", "connect here", "invert flow",
            "change to inflow", "change to outflow", "change to biflow", "change to inhibitor", "change to reset",
            "change to creator", "change to noncreator", "change to reader", "change to nonreader", "change to updater",
            "change to nonupdater", "change to deleter", "change to nondeleter", "add point", "delete point",
            "change to transition", "flatten", "change to subnet", "change to subnets", "change to place xor", "change to timed",
            "change to untimed", "change to xor", "change to and", "change to case sensitive", "change to case insensitive",
            "change to store", "change to channel", "add token", "remove token", "desel esparza abstraction", "unfold xor",
            "merge arcs", "transition loop addition", "place loop addition", "place expansion", "transition expansion",
            "duplicate node", "well formed free choice reduction", "workflowreduction", "allworkflowreduced",
            "fusion of series places", "fusion of series transitions", "fusion of parallel places", "fusion of parallel transitions",
            "elimination of self loop places", "elimination of self loop transitions", "murata rules", "identity transitions",
            "identical transitions", "berthelot rules"};
        var properties = new[] {"is inflow", "is outflow", "is biflow", "is inhibitor", "is reset", "is creator", "is reader",
            "is updater", "is deleter", "is timed", "is xor", "is case sensitive", "is store"};
        // Comparing full sorted lists fails on a missing name and also on an extra one.
        Assert.Equal(commands.OrderBy(k => k), tableOf(editor, "_commands"));
        Assert.Equal(properties.OrderBy(k => k), tableOf(editor, "_properties"));
        // Both constructors must register the same commands.
        Assert.Equal(tableOf(editor, "_commands"), tableOf(live(), "_commands"));
    }

    [Fact]
    public void NamesAreNormalizedAndUnknownOnesDoNothing()
    {
        var net = new PNMLDocument();
        var p = Place(net, 13, 7);
        var s = Sel(net, p);
        // A mixed-case, hyphenated name still resolves, so names are normalized before lookup.
        Assert.True(editor["Snap-Nodes", s]);
        editor.Apply("no such command", s);
        editor.Apply("", s);
        Assert.False(editor["", s]);
        Assert.False(editor.HoldsOn("is nothing", s));
        // Neither the unknown name nor the empty name moved the place.
        Assert.Equal(new Point(13, 7), p.Center);
        editor.Apply("SNAP", s);
        Assert.Equal(Point.Empty, p.Center);
    }

    [Fact]
    public void AlignAndDistribute()
    {
        var net = new PNMLDocument();
        var a = Place(net, 0, 10);
        var b = Place(net, 10, 30);
        var c = Place(net, 100, 20);
        editor.Apply("HAlign", All(net));
        Assert.Equal(new[] {20, 20, 20}, new[] {a.cY, b.cY, c.cY});
        // With x at 0, 10 and 100, b moves to 50, halfway between the outer two.
        editor.Apply("HDistr", All(net));
        Assert.Equal(50, b.cX);
        // One element alone can't be aligned, so VAlign doesn't apply.
        Assert.False(editor["VAlign", Sel(net, a)]);
    }

    [Fact]
    public void FlipsAndRotations()
    {
        var net = new PNMLDocument();
        var a = Place(net, 0, 0);
        var b = Place(net, 100, 0);
        var t = Trans(net, 300, 300);
        t.Dimension = new Size(40, 20);
        editor.Apply("HFlip", Sel(net, a, b));
        Assert.Equal(new[] {101, 1}, new[] {a.cX, b.cX});
        editor.Apply("VFlip", Sel(net, a, t));
        Assert.Equal(new Point(300, -9), t.Center);
        // Rotation swaps the 40×20 transition's width and height, and LRotate undoes RRotate.
        editor.Apply("RRotate", Sel(net, t));
        Assert.Equal(new Size(20, 40), t.Dimension);
        editor.Apply("LRotate", Sel(net, t));
        Assert.Equal(new Size(40, 20), t.Dimension);
    }

    [Fact]
    public void SpringStepSnapAndUnoverlap()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        Flow(p, Trans(net, 400, 0));
        // p is pulled toward the transition it is linked to and ends at (10, 0). Each later step
        // starts from the position the previous step left.
        editor.Apply("springstep", Sel(net, p));
        Assert.Equal(new Point(10, 0), p.Center);
        var q = Place(net, 12, 3);
        editor.Apply("unoverlap", Sel(net, p, q));
        Assert.Equal(new Point(52, 0), p.Center);
        editor.Apply("snap", Sel(net, p));
        Assert.Equal(new Point(40, 0), p.Center);
    }

    [Fact]
    public void SelectAllClearAndDelete()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        Flow(p, Trans(net, 100, 0));
        // The selection starts empty and "select all" fills it with the place, the transition and
        // the arc.
        var s = Sel(net);
        editor.Apply("select all", s);
        Assert.Equal(3, s.Count());
        editor.Apply("clear selection", s);
        Assert.True(s.IsEmpty());
        editor.Apply("delete", Sel(net, p));
        // Only the transition remains, so the arc went with its place.
        Assert.Equal(1, net.ContentAsSelection.Count());
    }

    [Fact]
    public void ConnectHereAndSupportPointsFollowTheProviders()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        var t = Trans(net, 100, 0);
        var ed = live();
        var s = Sel(net, p);
        // primary is still null, so there is no node to connect to.
        Assert.False(ed["connect here", s]);
        primary = t;
        ed.Apply("connect here", s);
        // The new arc ends up in the selection, and the cast means it joins the place to a
        // transition.
        var arc = (PNMLTransPlaceArc) s.Arcs.One;
        Assert.Same(t, arc.transNode);
        primary = arc;
        pointer = new Point(50, 50);
        // segment is still -1, so no point is added.
        ed.Apply("add point", s);
        Assert.Equal(0, arc.SupportPoints.Count());
        segment = 0;
        // With segment 0, each call adds one point.
        ed.Apply("add point", s);
        ed.Apply("add point", s);
        Assert.Equal(2, arc.SupportPoints.Count());
        supportPoint = 1;
        // supportPoint 1 picks which of the two points to delete.
        ed.Apply("delete point", s);
        Assert.Equal(1, arc.SupportPoints.Count());
        var twin = Flow(p, t);
        // The twin gets the same route, and merging the two parallel arcs leaves one arc that
        // consumes 2 tokens.
        twin.SupportPoints = arc.SupportPoints.Clone();
        ed.Apply("merge arcs", Sel(net, arc, twin));
        Assert.Equal(1, t.ConnectingArcs.Count());
        Assert.Equal(2, t.ConnectingArcs.One.NrTokensConsumed);
    }

    [Fact]
    public void ArcTypesAndAspectsChangeAndAreTold()
    {
        var net = new PNMLDocument();
        var a = Flow(Place(net, 0, 0), Trans(net, 100, 0));
        var ed = live();
        // With primary set, HoldsOn answers about the primary arc even for an empty selection.
        primary = a;
        Assert.True(ed.HoldsOn("is inflow", Sel(net)));
        ed.Apply("invert flow", Sel(net, a));
        Assert.True(ed.HoldsOn("is outflow", Sel(net)));
        ed.Apply("change to reset", Sel(net, a));
        Assert.True(ed.HoldsOn("is reset", Sel(net)));
        // An arc that is already reset can't be changed to reset again.
        Assert.False(ed["change to reset", Sel(net, a)]);
        var store = new PNMLPlace(true, false, Point.Empty, PNMLNode.DefaultSize, net);
        var u = new PNMLTransPlaceArc("U", Trans(net, 0, 100), store);
        primary = u;
        Assert.False(ed.HoldsOn("is reader", Sel(net)));
        ed.Apply("change to reader", Sel(net, u));
        Assert.True(ed.HoldsOn("is reader", Sel(net)));
        // Dropping the updater aspect leaves "R" as the full type.
        ed.Apply("change to nonupdater", Sel(net, u));
        Assert.Equal("R", u.FullType);
        Assert.False(ed.HoldsOn("is updater", Sel(net)));
    }

    [Fact]
    public void PagesComeAndGo()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        var t = Trans(net, 100, 0);
        var u = Trans(net, 100, 100);
        Flow(p, t);
        Flow(p, u);
        var s = Sel(net, t, u);
        // Each selected transition becomes its own page, giving 2.
        editor.Apply("change to subnets", s);
        Assert.Equal(2, Count<PNMLPage>(net));
        editor.Apply("change to transition", s);
        Assert.Equal(0, Count<PNMLPage>(net));
        editor.Apply("change to subnet", s);
        Assert.Equal(1, Count<PNMLPage>(net));
        editor.Apply("flatten", s);
        // After flattening, p again feeds two nodes directly, and the net is back to three nodes.
        Assert.Equal(2, p.Postset.Count());
        Assert.Equal(3, net.Nodes.Count());
        // p.Postset.One is one of the two transitions, and turning it into a place-xor leaves
        // exactly one page.
        editor.Apply("change to place xor", Sel(net, p.Postset.One));
        Assert.True(((PNMLPage) ((PNMLSelection) net.ContentAsSelection).OfType<PNMLPage>().Single()).IsPlaceXor);
    }

    [Fact]
    public void NodeKindsAndTokens()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        var t = Trans(net, 100, 0);
        var s = Sel(net, p, t);
        editor.Apply("change to timed", s);
        Assert.True(editor.HoldsOn("is timed", s));
        editor.Apply("change to xor", s);
        Assert.True(editor.HoldsOn("is xor", s));
        editor.Apply("change to and", s);
        Assert.False(editor.HoldsOn("is xor", s));
        editor.Apply("add token", s);
        editor.Apply("add token", s);
        editor.Apply("remove token", s);
        // Two adds and one remove leave p with one token.
        Assert.Equal(1, p.Marking.Count());
        editor.Apply("change to case sensitive", s);
        Assert.True(editor.HoldsOn("is case sensitive", s));
        // Once the nodes are case sensitive, "add token" no longer applies.
        Assert.False(editor["add token", s]);
        editor.Apply("change to store", s);
        Assert.True(editor.HoldsOn("is store", s));
        editor.Apply("change to channel", s);
        Assert.False(editor.HoldsOn("is store", s));
    }

    [Fact]
    public void UnfoldXor()
    {
        var net = new PNMLDocument();
        var t = Trans(net, 100, 0);
        t.IsXor = true;
        Flow(Place(net, 0, 0), t);
        Flow(Place(net, 0, 100), t);
        Flow(t, Place(net, 200, 0));
        // The xor transition has two input places and one output place, and unfolding it yields a
        // page whose net holds one place.
        editor.Apply("Unfold XOR", Sel(net, t));
        var page = ((PNMLSelection) net.ContentAsSelection).OfType<PNMLPage>().Single();
        Assert.Equal(1, page.net.place.Count());
    }

    [Fact]
    public void ExpansionsDuplicatesAndLoopAdditionsGrowTheNet()
    {
        var net = new PNMLDocument();
        var p = Place(net, 0, 0);
        var t = Trans(net, 100, 0);
        Flow(p, t);
        Flow(t, Place(net, 200, 0));
        editor.Apply("Place Expansion", Sel(net, p));
        // Expanding p adds two nodes, taking the count from 3 to 5; expanding t adds two more.
        Assert.Equal(5, net.Nodes.Count());
        editor.Apply("Transition Expansion", Sel(net, t));
        Assert.Equal(7, net.Nodes.Count());
        var s = Sel(net, p);
        editor.Apply("Duplicate Node", s);
        Assert.Equal(8, net.Nodes.Count());
        // The duplicate replaces p in the selection, and the node count rises by one.
        Assert.False(s.Contains(p));
        editor.Apply("Transition Loop Addition", Sel(net, p));
        editor.Apply("Place Loop Addition", Sel(net, t));
        Assert.Equal(10, net.Nodes.Count());
        // Place loop addition works on a transition, not on a place.
        Assert.False(editor["Place Loop Addition", Sel(net, p)]);
    }

    [Fact]
    public void FreeChoiceReductions()
    {
        var net = new PNMLDocument();
        var p0 = Place(net, 0, 0);
        var t1 = Trans(net, 100, 0);
        var pa = Place(net, 200, 0);
        var t2 = Trans(net, 300, 0);
        Flow(p0, t1);
        Flow(t1, pa);
        Flow(pa, t2);
        Flow(t2, p0);
        // The four-node cycle p0, t1, pa, t2 qualifies for the abstraction, and reducing it leaves
        // two nodes, after which the abstraction no longer applies.
        Assert.True(editor["Desel/Esparza abstraction", All(net)]);
        editor.Apply("Well Formed Free Choice reduction", All(net));
        Assert.Equal(2, net.Nodes.Count());
        Assert.False(editor["Desel/Esparza abstraction", All(net)]);
    }

    /// <summary>
    /// A six-node net: place i, a transition ts splitting into places a and b, a transition tj
    /// joining them, and place o.
    /// </summary>
    static PNMLDocument workflow()
    {
        var net = new PNMLDocument();
        var i = Place(net, 0, 0);
        var ts = Trans(net, 100, 0);
        var a = Place(net, 200, 0);
        var b = Place(net, 200, 100);
        var tj = Trans(net, 300, 0);
        var o = Place(net, 400, 0);
        Flow(i, ts); Flow(ts, a); Flow(ts, b); Flow(a, tj); Flow(b, tj); Flow(tj, o);
        return net;
    }

    [Fact]
    public void WorkflowReductions()
    {
        var net = workflow();
        editor.Apply("WorkflowReduction", All(net));
        // One workflow reduction takes 6 nodes to 5. "AllWorkflowReduced" then goes on to 3, after
        // which none applies.
        Assert.Equal(5, net.Nodes.Count());
        editor.Apply("AllWorkflowReduced", All(net));
        Assert.Equal(3, net.Nodes.Count());
        Assert.False(editor["WorkflowReduction", All(net)]);
    }

    [Fact]
    public void MurataAndBerthelotRules()
    {
        var net = workflow();
        // The split through a and b blocks series fusion at first.
        Assert.False(editor["fusion of series places", All(net)]);
        Assert.False(editor["fusion of parallel transitions", All(net)]);
        editor.Apply("fusion of parallel places", All(net));
        // Fusing the parallel places a and b leaves a chain, so both series fusions now apply.
        Assert.True(editor["fusion of series places", All(net)]);
        Assert.True(editor["fusion of series transitions", All(net)]);
        editor.Apply("murata rules", All(net));
        Assert.Equal(1, net.Nodes.Count());
        var loops = new PNMLDocument();
        // p holds one token and has self-loops through t and u, plus another transition feeding
        // it.
        var p = Place(loops, 0, 0, 1);
        var t = Trans(loops, 100, 0);
        Flow(p, t); Flow(t, p);
        var u = Trans(loops, 100, 100);
        Flow(p, u); Flow(u, p);
        Flow(Trans(loops, 0, 100), p);
        Assert.True(editor["elimination of self-loop transitions", All(loops)]);
        Assert.True(editor["identical transitions", All(loops)]);
        Assert.True(editor["identity transitions", All(loops)]);
        // Berthelot rules reduce this five-node net to 2 nodes.
        editor.Apply("berthelot rules", All(loops));
        Assert.Equal(2, loops.Nodes.Count());
        var marked = new PNMLDocument();
        var q = Place(marked, 0, 0, 1);
        var v = Trans(marked, 100, 0);
        // Marked place q loops through v, which also outputs to another place.
        Flow(q, v); Flow(v, q); Flow(v, Place(marked, 200, 0));
        Assert.True(editor["elimination of self-loop places", All(marked)]);
    }

    [Fact]
    public void RecursiveManagerCarriesACommandIntoThePagesNet()
    {
        var net = new PNMLDocument();
        var page = new PNMLPage(Point.Empty, PNMLNode.DefaultSize, net);
        var inner = Place(page.net, 0, 0);
        var t = Trans(page.net, 100, 0);
        Flow(inner, t);
        var outer = Place(net, 300, 300);
        var recursive = new PNMLRecursiveNetManager(editor);
        // The recursive wrapper checks the command against the page's inner net.
        Assert.True(recursive["add token", Sel(net, page)]);
        recursive.Apply("add token", Sel(net, page));
        Assert.Equal(1, inner.Marking.Count());
        // The token lands on the place inside the page, and the outer place stays empty.
        Assert.Equal(0, outer.Marking.Count());
        // Without an inner manager there is nothing to delegate to, so it answers false.
        Assert.False(new PNMLRecursiveNetManager(null)["add token", Sel(net, page)]);
        // Without pages it answers for the selection that Apply gets, not for the rest of the net.
        Assert.False(recursive["add token", Sel(net, Trans(net, 400, 300))]);
    }
}
