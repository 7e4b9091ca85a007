Imports System.ComponentModel

''' <summary>
''' One row of the maintenance panel's diagnostics summary (dgvDiagSummary): a module, loop or
''' maintenance counter and its state. Status takes the state numbers the unit and the panel use:
''' 1 good, 2 warning, 3 alarm (due), anything else not available; the row shows them in its
''' Good / Warn / Alarm columns.
''' </summary>
Public Class DiagParameters
    Implements INotifyPropertyChanged

    Public Enum eHealth As Integer
        eUAvailable = 0
        eUGood = 1
        eUFault = 3
    End Enum

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private miState As Integer

    Public Property LpId As Integer
    Public Property LpName As String
    Public Property IsEnabled As Boolean
    Public Property Tag As String

    Public Sub New(owner As MaintenancePanel)
    End Sub

    Public Sub Status(ByVal State As Integer)
        If State = miState Then Return
        miState = State
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Good"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Warn"))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Alarm"))
    End Sub

    Public ReadOnly Property Good As Boolean
        Get
            Return miState = 1
        End Get
    End Property

    Public ReadOnly Property Warn As Boolean
        Get
            Return miState = 2
        End Get
    End Property

    Public ReadOnly Property Alarm As Boolean
        Get
            Return miState = 3
        End Get
    End Property
End Class

''' <summary>
''' Where a diagnostics row stands in the summary list (Index) and what it shows (Tag).
''' </summary>
Public Class MStatus
    Public Enum eMStatus As Integer
        eNI = 0
        eGood = 1
        eMarginal = 2
    End Enum

    Public Property Index As Integer
    Public Property Tag As String
End Class

''' <summary>
''' The positions of the two user maintenance counters in the diagnostics summary.
''' </summary>
Public Class DiagnosticsStatus
    Public Property Maint1Index As Integer
    Public Property Maint1Enabled As Boolean
    Public Property Maint2Index As Integer
    Public Property Maint2Enabled As Boolean
End Class
