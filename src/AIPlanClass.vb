''' <summary>
''' One plan of the older AI (AIClass.TPlanObj), held by the units it steers through
''' UnitClass.AIPlanRef; HQ is the unit number of the HQ the plan is built around (-1 = none).
''' </summary>
Public Class AIPlanClass
    Public HQ As Integer = -1
End Class
