' Holds one cascade parameter's values (name, low and high limits, and an enable flag) for a grid
' or other binding. A change to the enable flag reaches the parent control only while Enabled is
' True. In that case the parent's cascade enable is updated for this ParameterId and its static
' graph is redrawn.
Imports System.ComponentModel

Public Class CascadeParameters
    Implements INotifyPropertyChanged
    Implements IEditableObject

    ''' <summary>
    ''' Parent control, set only by the constructor; LpCascEn calls into it whenever Enabled is
    ''' True.
    ''' </summary>
    Private moParent As UCBasicCasc

    Private lId As Int16
    ''' <summary>
    ''' Starts False, so LpCascEn only stores its value until Enabled is set True.
    ''' </summary>
    Private mbEnabled As Boolean

    Dim _lname As String
    ''' <summary>
    ''' Limits are kept as strings; nothing here parses them or checks their range.
    ''' </summary>
    Private lCascLo As String
    Private lCascHi As String
    Private lCascEn As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Enabled As Boolean
        Get
            Return mbEnabled
        End Get
        Set(ByVal Value As Boolean)
            mbEnabled = Value
        End Set
    End Property

    Public Property ParameterId As Int16
        Get
            Return lId
        End Get
        Set(ByVal Value As Int16)
            lId = Value
        End Set
    End Property

    Private Property lname As String
        Get
            Return _lname
        End Get
        Set(value As String)
            _lname = value
        End Set
    End Property

    Public Property LpName() As String
        Get
            Return lname
        End Get
        Set(value As String)
            lname = value
        End Set
    End Property

    Public Property LpCascLo As String
        Get
            Return lCascLo
        End Get
        Set(ByVal Value As String)
            lCascLo = Value
        End Set
    End Property

    Public Property LpCascHi As String
        Get
            Return lCascHi
        End Get
        Set(ByVal Value As String)
            lCascHi = Value
        End Set
    End Property

    Public Property LpCascEn As Boolean
        Get
            Return lCascEn
        End Get
        Set(ByVal Value As Boolean)
            lCascEn = Value
            ' The field is stored first, then pushed. For example, with Enabled True and
            ' ParameterId 3, setting False calls SetCascadeEnable(3, False) and then
            ' DrawStaticGraph.
            If mbEnabled Then
                moParent.SetCascadeEnable(lId, Value)
                moParent.DrawStaticGraph()
            End If
        End Set
    End Property

    Sub New(ByVal Parent As UCBasicCasc)
        moParent = Parent

        mbEnabled = False
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with the given property name for bound listeners.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub


    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit

    End Sub
End Class
