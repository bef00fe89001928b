' Callback signatures that let modifiers query booleans, a grid, points, rectangle hits and arc
' support-point indices at the time they run.
Imports PNML
Imports Drawing.HitTesting
Imports Drawing
Imports System.Drawing

Namespace PNMLModifiers
  Public Delegate Function BooleanProvider() As Boolean
  Public Delegate Function GridProvider() As Grid
  Public Delegate Function PointProvider() As Point
  Public Delegate Function RectangleHitProvider() As RectangleHit
  Public Delegate Function SegmentProvider(ByVal arc As PNMLArc, ByVal pt As Point) As Integer 'what segment is the pt on, if any
  ''' <summary>
  ''' Returns an index into the arc's support points; PNMLRemoveSupportPoint treats any value above
  ''' zero as one to remove.
  ''' </summary>
  Public Delegate Function SupportPointProvider(ByVal arc As PNMLArc) As Integer

End Namespace
