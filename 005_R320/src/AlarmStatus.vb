' Holds one alarm event row for binding: a name, an alarm type, value text and three nullable
' times for when the alarm occurred, returned to normal and was acknowledged. Every setter except
' Id's stores its value, then raises PropertyChanged with the property's name so bound views
' update. Unlike the parameters row, it writes to no other object, and its IEditableObject methods
' are empty, so a cancelled edit is not rolled back.
Imports System.ComponentModel

Public Class AlarmStatus
    Implements INotifyPropertyChanged
    Implements IEditableObject

#Region "Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' VB is case-insensitive, so the lower-case onPropertychanged calls in the setters all reach
    ''' this method.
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
#End Region


#Region "Properties"
    Private lId As Short
    ''' <summary>
    ''' Id is stored without notification, so a view bound to it will not see later changes.
    ''' </summary>
    Public Property Id() As Short
        Get
            Return lId
        End Get
        Set(ByVal value As Short)
            lId = value
        End Set
    End Property

    ''' <summary>
    ''' The private auto-properties here are plain backing stores for the public properties.
    ''' </summary>
    Private Property lname As String
    Public Property LpName() As String
        Get
            Return lname
        End Get
        Set(ByVal value As String)
            lname = value
            onPropertychanged("LpName")
        End Set
    End Property

    Private Property aType As String
    Public Property AlarmType() As String
        Get
            Return aType
        End Get
        Set(ByVal value As String)
            aType = value
            onPropertychanged("AlarmType")
        End Set
    End Property

    Private Property aTimeStamp As System.Nullable(Of Date)
    ''' <summary>
    ''' Nothing is a valid value here and is stored and announced like any date, and the same holds
    ''' for the normal and acknowledge times.
    ''' </summary>
    Public Property Timestamp() As System.Nullable(Of Date)
        Get
            Return aTimeStamp
        End Get
        Set(ByVal value As System.Nullable(Of Date))
            aTimeStamp = value
            onPropertyChanged("Timestamp")
        End Set
    End Property

    Private Property aAlarmVal As String
    ''' <summary>
    ''' The alarm value is kept as text and is never parsed or checked here.
    ''' </summary>
    Public Property AlarmValue() As String
        Get
            Return aAlarmVal
        End Get
        Set(ByVal value As String)
            aAlarmVal = value
            onPropertyChanged("AlarmValue")
        End Set
    End Property

    Private Property aNormalTimestamp As System.Nullable(Of Date)
    Public Property NormalTimestamp() As System.Nullable(Of Date)
        Get
            Return aNormalTimestamp
        End Get
        Set(ByVal value As System.Nullable(Of Date))

            aNormalTimestamp = value
            onPropertyChanged("NormalTimestamp")
        End Set
    End Property

    Private Property aAckTimestamp As System.Nullable(Of Date)
    Public Property AckTimestamp() As System.Nullable(Of Date)
        Get
            Return aAckTimestamp
        End Get
        Set(ByVal value As System.Nullable(Of Date))

            aAckTimestamp = value
            OnPropertyChanged("AckTimestamp")
        End Set
    End Property

#End Region



End Class
