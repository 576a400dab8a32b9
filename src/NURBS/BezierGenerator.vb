' Declares a NURBS-namespace class that has no members.
Imports InStep.NURBS.NurbsMath

Namespace NURBS
Public Class BezierGenerator
End Class
End Namespace
