/*
 * Moves each selected node one spring-layout step. Other nodes in the whole net that are closer
 * than the ideal distance push it away, and arc-connected ones that are farther pull it closer.
 * The summed shift is scaled by the step factor and rounded to whole units. Applies makes the same
 * pass without moving anything.
 */
using System;
using System.Drawing;
using PNML;

namespace PNMLModifiers
{
    public class PNMLSpringStep : PNMLModifier
    {
        float _idealDist;
        float _stepFactor;

        public PNMLSpringStep(float idealDist, float stepFactor) {
            _idealDist = idealDist;
            // Clamped to between float.Epsilon and 1, e.g. 2 becomes 1 and -0.5 becomes
            // float.Epsilon.
            _stepFactor = Math.Max(float.Epsilon,Math.Min(stepFactor,1));
        }

        public override bool Applies(IPNMLSelectionRO sel) {
            return springStep(sel, false);
        }

        public override void Apply(IPNMLSelection sel) {
            springStep(sel, true);
        }

        private bool springStep(IPNMLSelectionRO sel, bool reallyDoIt) {
            bool appliedAtLeastOnce = false;
            PNMLNodes nodesToLayout = sel.Nodes;
            PNMLNodes theOtherNodes = sel.Net.Nodes;
            foreach (PNMLNode n in nodesToLayout) {
                double sumOfAllHorDists = 0;
                double sumOfAllVerDists = 0;
                foreach (PNMLNode n2 in theOtherNodes) {
                    if (n2 == n) continue;
                    PointF horVerDist = new PointF(n2.cX - n.cX, n2.cY - n.cY);
                    double dist = Math.Sqrt(Math.Pow(horVerDist.X, 2) + Math.Pow(horVerDist.Y, 2));
                    if (dist == _idealDist) continue;
                    if (dist > _idealDist && !n.AnArcExistsBetween(n2)) continue;
                    // whether dist < _idealDist or ( dist > _idealDist && a connecting arc exists)
                    double distToAdd = dist - _idealDist;
                    // At zero distance both components are zero, so this branch adds nothing and
                    // only avoids dividing by zero.
                    if (dist == 0)
                    { sumOfAllHorDists += horVerDist.X; sumOfAllVerDists += horVerDist.Y; }
                    else
                    { sumOfAllHorDists += distToAdd * (horVerDist.X / dist); sumOfAllVerDists += distToAdd * (horVerDist.Y / dist); }
                }
                Point horVerChange = new Point(Convert.ToInt32(Math.Min(sumOfAllHorDists * _stepFactor, Int32.MaxValue)), 
                                               Convert.ToInt32(Math.Min(sumOfAllVerDists * _stepFactor, Int32.MaxValue)));
                // Convert.ToInt32 rounds half to even, so 0.5 becomes 0 and the node is skipped.
                if (Math.Abs(horVerChange.X) < 1 && Math.Abs(horVerChange.Y) < 1) continue;
                // The dry run answers true at the first node that would move. Nodes move one at a
                // time, so later nodes see earlier moves.
                if (!reallyDoIt) return true;
                appliedAtLeastOnce = true;
                n.Offset(horVerChange.X, horVerChange.Y);
            }
            return appliedAtLeastOnce;
        }
    }
}
