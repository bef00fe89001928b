/*
 * Lays out p1 to p3 along y = 0 and t1 to t3 offset by (100, 100), links each ti by an inflow arc
 * from pi and an outflow arc to the next place, and leaves p1 as the only marked place. Print
 * lists the net's content by kind: places with their token count, transitions, and arcs with their
 * type and end names.
 */
using System;
using System.Drawing;
using System.Linq;
using PNML;
using PNMLManagers;

/// <summary>Builds a marked cycle, prints it, reduces it with "murata rules" and prints it again.</summary>
static class Program
{
    static void Print(string title, PNMLNet net)
    {
        Console.WriteLine(title);
        foreach (PNMLNetElement e in net.ContentAsSelection)
        {
            if (e is PNMLPlace p) Console.WriteLine($"  place {p.Name} with {p.Marking.Count()} token(s)");
            else if (e is PNMLTransition t) Console.WriteLine($"  transition {t.Name}");
            else if (e is PNMLArc a) Console.WriteLine($"  {a.FullType} arc {a.sourceNode.Name} -> {a.targetNode.Name}");
        }
    }

    static void Main()
    {
        var net = new PNMLDocument();
        var places = Enumerable.Range(1, 3).Select(i => new PNMLPlace(false, false, new Point(200 * i, 0), PNMLNode.DefaultSize, net) {Name = "p" + i}).ToArray();
        var transitions = Enumerable.Range(1, 3).Select(i => new PNMLTransition(false, new Point(200 * i + 100, 100), PNMLNode.DefaultSize, net) {Name = "t" + i}).ToArray();
        places[0].Marking.Add(new PNMLTokenContent());
        for (int i = 0; i < 3; i++)
        {
            new PNMLTransPlaceArc("inflow", transitions[i], places[i]);
            // (i + 1) % 3 sends t3's output back to p1, which closes the cycle.
            new PNMLTransPlaceArc("outflow", transitions[i], places[(i + 1) % 3]);
        }
        Print("Before:", net);
        var editor = new PNMLEditor();
        var all = net.ContentAsSelection;
        // The selection holds every element of the net, so the rules may rewrite all of it before
        // the second Print.
        editor.Apply("murata rules", all);
        Print("After murata rules:", net);
    }
}
