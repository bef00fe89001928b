/*
 * Builds an editor whose commands and properties are stored by name in the base manager, with each
 * name mapped to one modifier or property object. Both constructors call the same registration
 * method. The first takes callbacks from the caller for the primary element, a point, a support
 * point index, a segment index, a grid and a rectangle hit, and passes them into the modifiers
 * that need them. The parameterless constructor passes callbacks that return no element, the empty
 * point, support point 0, segment -1, a grid built from the default node size and an outside hit.
 * Many commands are built by chaining smaller modifiers in sequence or wrapping them to run per
 * element.
 */
using System;
using System.Drawing;
using PNML;
using PNMLModifiers;
using PNMLProperties;
using PNMLReductions.Berthelot;
using PNMLReductions.Murata;
using PNMLSynthesis;
using PNMLWorkflow;
using wellformedfreechoice;

namespace PNMLManagers
{
    public class PNMLEditor : PNMLNetManager
    {
        public PNMLEditor(PNMLNetElementProvider primarySelector, PointProvider pointer, SupportPointProvider supportPointer, SegmentProvider segmentPointer, PNMLModifiers.GridProvider g, RectangleHitProvider where)
        {
            // An exception during registration is caught, so the editor is still built and keeps
            // the commands added before the exception.
            try
            {
                addCommandsAndProperties(primarySelector, pointer, supportPointer, segmentPointer, g, where);
            }
            catch (Exception)
            {
            }
        }

        private PNMLNetElement noPrimarySelection()
        {
            return null;
        }

        private Point pointZero()
        {
            return Point.Empty;
        }

        private int noSupportPoint(PNMLArc arc)
        {
            return 0;
        }

        private int noSegment(PNMLArc arc, Point pt)
        {
            return -1;
        }

        private Drawing.Grid transWideGrid()
        {
            return new Drawing.Grid(Size.Empty, PNMLNode.DefaultSize, PNMLNode.DefaultSize);
        }

        private Drawing.HitTesting.RectangleHit hitOutside()
        {
            return Drawing.HitTesting.RectangleHit.Outside;
        }

        public PNMLEditor()
        {
            try
            {
                addCommandsAndProperties(new PNMLNetElementProvider(noPrimarySelection), new PointProvider(pointZero), new SupportPointProvider(noSupportPoint), new SegmentProvider(noSegment), new PNMLModifiers.GridProvider(transWideGrid), new RectangleHitProvider(hitOutside));
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Every name passes through the base class's normalization, so case and punctuation runs
        /// do not matter: "Desel/Esparza abstraction" is stored as "desel esparza abstraction". A
        /// name registered twice keeps only the later object.
        /// </summary>
        private void addCommandsAndProperties(PNMLNetElementProvider primarySelector, PointProvider pointer, SupportPointProvider supportPointer, SegmentProvider segmentPointer, PNMLModifiers.GridProvider g, RectangleHitProvider where)
        {
            AddCommand("HAlign", new PNMLAlign(false));
            AddCommand("VAlign", new PNMLAlign(true));
            AddCommand("HDistr", new PNMLDistribute(false));
            AddCommand("VDistr", new PNMLDistribute(true));
            // The first argument is twice the default node's height plus width, so a 40 by 40 node
            // would give 160.
            AddCommand("springstep", new PNMLSpringStep(2 * (PNMLNode.DefaultSize.Height + PNMLNode.DefaultSize.Width), 0.2f));
            AddCommand("select all", new PNMLSelectAll());
            AddCommand("clear selection", new PNMLClearSelection());
            AddCommand("delete", new PNMLDelete());
            AddCommand("HFlip", new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.HorizontalFlip));
            AddCommand("VFlip", new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.VerticalFlip));
            AddCommand("LRotate", new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.LeftRotate));
            AddCommand("RRotate", new PNMLLinearlyTransformCentered(PNMLLinearlyTransform.RightRotate));
            AddCommand("snap nodes", new PNMLSnapNodesToGrid(g, where));
            AddCommand("snap arcs", new PNMLSnapArcsToGrid(g));
            // Runs node snapping and then arc snapping, using new instances rather than the ones
            // registered under "snap nodes" and "snap arcs".
            AddCommand("Snap", new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLSnapNodesToGrid(g, where), new PNMLSnapArcsToGrid(g)}));
            // Removes overlaps within the selection first, then overlaps with the rest of the net.
            AddCommand("unoverlap", new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLUnOverlapWithin(), new PNMLUnOverlapWithRest()}));
            AddCommand("connect here", new PNMLAddedOrOriginal(new PNMLConnectHere(primarySelector)));
            AddCommand("invert flow", new PNMLEachElementModifier(new PNMLInvertArcFlow()));
            string[] channelArcs = new string[] {"inflow", "outflow", "biflow", "inhibitor", "reset"};
            // Each arc type gives a command and a property, such as "change to inflow" and "is
            // inflow".
            foreach (string typ in channelArcs)
            {
                // Channel arc changes are wrapped in PNMLTestedOnPrimaryModifier with the primary
                // selector, but the store aspect changes below are not. Each "is" property is
                // evaluated through the primary selector.
                AddCommand("change to " + typ, new PNMLTestedOnPrimaryModifier(new PNMLEachElementModifier(new PNMLChangeChannelArcType(typ)), primarySelector));
                AddProperty("is " + typ, new PNMLOnPrimarySelector(new PNMLContainsArcType(typ), primarySelector));
            }
            string[] storeArcAspects = new string[] {"creator", "reader", "updater", "deleter"};
            foreach (string typ in storeArcAspects)
            {
                AddCommand("change to " + typ, new PNMLEachElementModifier(new PNMLChangeStoreArcAspect(typ)));
                // The prefix is joined without a space, so the command name is "change to
                // noncreator" and not "change to non creator".
                AddCommand("change to non" + typ, new PNMLEachElementModifier(new PNMLChangeStoreArcAspect("non" + typ)));
                AddProperty("is " + typ, new PNMLOnPrimarySelector(new PNMLContainsArcAspect(typ), primarySelector));
            }
            // Both point edits go through the primary selector. Adding a point uses the point and
            // segment callbacks, and deleting one uses the support point callback.
            AddCommand("add point", new PNMLOnPrimaryModifier(new PNMLAddSupportPoint(pointer, segmentPointer), primarySelector));
            AddCommand("delete point", new PNMLOnPrimaryModifier(new PNMLRemoveSupportPoint(supportPointer), primarySelector));
            // Both commands use the same class and differ only in the flag they pass.
            AddCommand("change to transition", new PNMLChangeToTransition(false));
            AddCommand("flatten", new PNMLChangeToTransition(true));
            AddCommand("change to subnet", new PNMLChangeToSubnet());
            // Unlike "change to subnet", this command wraps the same modifier in
            // PNMLEachElementAsSelModifier.
            AddCommand("change to subnets", new PNMLEachElementAsSelModifier(new PNMLChangeToSubnet()));
            AddCommand("change to place xor", new PNMLChangeToPlaceXor());
            AddCommand("change to timed", new PNMLEachElementModifier(new PNMLSetTimedness(true)));
            // The untimed modifier is kept in a variable because the same instance serves as the
            // "change to untimed" command and backs the "is timed" property. The xor, case
            // sensitivity and store pairs below follow the same pattern.
            IPNMLModifier notTimed = new PNMLEachElementModifier(new PNMLSetTimedness(false));
            AddCommand("change to untimed", notTimed);
            AddProperty("is timed", new PNMLApplies(notTimed));
            AddCommand("change to xor", new PNMLEachElementModifier(new PNMLSetXorness(true)));
            IPNMLModifier notXor = new PNMLEachElementModifier(new PNMLSetXorness(false));
            AddCommand("change to and", notXor);
            AddProperty("is xor", new PNMLApplies(notXor));
            AddCommand("change to case sensitive", new PNMLEachElementModifier(new PNMLSetCaseSensitivity(true)));
            IPNMLModifier notCaseSensitive = new PNMLEachElementModifier(new PNMLSetCaseSensitivity(false));
            AddCommand("change to case insensitive", notCaseSensitive);
            AddProperty("is case sensitive", new PNMLApplies(notCaseSensitive));
            AddCommand("change to store", new PNMLEachElementModifier(new PNMLSetStoreness(true)));
            IPNMLModifier notStore = new PNMLEachElementModifier(new PNMLSetStoreness(false));
            AddCommand("change to channel", notStore);
            AddProperty("is store", new PNMLApplies(notStore));
            // Both token commands use PNMLSetNrOfTokens, one with 1 and the other with -1.
            AddCommand("add token", new PNMLEachElementModifier(new PNMLSetNrOfTokens(1)));
            AddCommand("remove token", new PNMLEachElementModifier(new PNMLSetNrOfTokens(-1)));
            AddCommand("Desel/Esparza abstraction", new PNMLAbstractionRule());
            AddCommand("Unfold XOR", new PNMLXor2And());
            // Arcs are merged first, and then each element's support points are normalized with 5.
            AddCommand("merge arcs", new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLMergeArcs(), new PNMLEachElementModifier(new PNMLNormalizeSupportPoints(5f))}));
            AddCommand("Transition Loop Addition", new PNMLLoopAddition());
            AddCommand("Place Loop Addition", new PNMLPlaceLoopAddition());
            // Place Expansion uses PNMLTransitionInterjection and Transition Expansion uses
            // PNMLPlaceInterjection. Each is followed by the same stretcher, and both are wrapped
            // in PNMLEachElementAsSelModifier.
            AddCommand("Place Expansion", new PNMLEachElementAsSelModifier(new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLTransitionInterjection(), new PNML1DStretcher(false, true)})));
            AddCommand("Transition Expansion", new PNMLEachElementAsSelModifier(new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLPlaceInterjection(), new PNML1DStretcher(false, true)})));
            AddCommand("Duplicate Node", new PNMLSequentialModifier(new IPNMLModifier[] {new PNMLDuplicate(), new PNMLCompactStretcher()}));
            // The reduction commands below take none of the callbacks, so they behave the same
            // under either constructor.
            AddCommand("Well Formed Free Choice reduction", new WellFormedFreeChoiceReduction());
            AddCommand("WorkflowReduction", new PNMLWorkflowReduction());
            AddCommand("AllWorkflowReduced", new PNMLWorkflowReduceAll());
            AddCommand("fusion of series places", new FusionOfSeriesPlaces());
            AddCommand("fusion of series transitions", new FusionOfSeriesTransitions());
            AddCommand("fusion of parallel places", new FusionOfParallelPlaces());
            AddCommand("fusion of parallel transitions", new FusionOfParallelTransitions());
            AddCommand("elimination of self-loop places", new EliminationOfSelfLoopPlaces());
            AddCommand("elimination of self-loop transitions", new EliminationOfSelfLoopTransitions());
            AddCommand("murata rules", new MurataRules());
            AddCommand("identity transitions", new IdentityTransition());
            AddCommand("identical transitions", new IdenticalTransition());
            AddCommand("berthelot rules", new BerthelotRules());
        }
    }
}
