' Adds to CalibrationPanel an enumeration of auto-calibration steps and error codes, plus a name
' and number pair whose text form is just its name.
Imports System.Windows.Controls

Partial Public Class CalibrationPanel
    Inherits UserControl

#Region "Auto Cal"
    Enum AutoCalState
        CAL_IDLE = 0
        CAL_POLARIZE = 1
        CAL_STABLE = 2
        CAL_ZEROWAIT = 3
        CAL_ZERO = 4
        CAL_100WAIT = 5
        CAL_100 = 6
        CAL_DONE = 7
        CAL_ERR_TEMP = 8
        CAL_ERR_POL = 9
        CAL_ERR_SZERO = 10
        CAL_ERR_ZERO = 11
        CAL_ERR_S100 = 12
        CAL_ERR_100 = 13
        CAL_ERR_PRB = 1048576
    End Enum

#End Region

#Region "Items for List"
    Structure LpItems
        Dim LpName As String
        Dim LpNum As Integer

        ''' <summary>
        ''' Lists that show items through ToString display LpName, while LpNum stays with the item.
        ''' </summary>
        Overrides Function ToString() As String
            Return LpName
        End Function
    End Structure
#End Region

End Class
