' Holds one row of alarm settings for a bound view and pushes its on/off toggles straight through
' to a loop object or a unit object given to the constructor. Each setter stores its value in a
' backing field, then raises PropertyChanged with the property's name so bindings refresh. The
' enable, audible and notify setters also route by Id: 40 writes the unit's level 2 fields, 41 its
' level 3 fields, and any other Id writes the loop's fields. Id must therefore be set before those
' toggles, because routing reads it when the toggle is assigned.
Imports System.ComponentModel
Imports System.Windows.Media

Public Class AlarmParameters
    Implements INotifyPropertyChanged
    Implements IEditableObject

#Region "Dependencies"
    ''' <summary>
    ''' Target of toggle writes when Id is neither 40 nor 41; it is set only by the constructor.
    ''' </summary>
    Dim moLoop As clsBF315Loop
    ''' <summary>
    ''' Target of toggle writes when Id is 40 or 41; it is also set only by the constructor.
    ''' </summary>
    Dim BF315Unit As clsBF315Unit


#End Region

#Region "Properties"
    Private lId As Short
    ''' <summary>
    ''' Selects the write target for the toggle setters, and it raises no PropertyChanged, so
    ''' bindings are not told when it changes.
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
    ''' Private auto-properties like this one serve as plain backing stores for the public
    ''' properties.
    ''' </summary>
    Private Property lrefmode As Short
    Public Property LpRefMode() As Short
        Get
            Return lrefmode
        End Get
        Set(ByVal value As Short)
            lrefmode = value
            OnPropertyChanged("LpRefMode")
        End Set
    End Property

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

    ''' <summary>
    ''' The deviation and absolute limits are kept as strings and are only stored and announced;
    ''' nothing here parses them or writes them to the loop or unit.
    ''' </summary>
    Private lSPDVLo As String
    Public Property LpSPDevLo() As String
        Get
            Return lSPDVLo
        End Get
        Set(ByVal value As String)
            lSPDVLo = value
            OnPropertyChanged("LpSPDevLo")
        End Set
    End Property

    Private lSPDVHi As String
    Public Property LpSPDevHi() As String
        Get
            Return lSPDVHi
        End Get
        Set(ByVal value As String)
            lSPDVHi = value
            OnPropertyChanged("LpSPDevHi")
        End Set
    End Property

    Private lSPDvEn As System.Nullable(Of Boolean)
    ''' <summary>
    ''' A Nothing value is stored and announced, but it writes no target for Id 40 or 41.
    ''' </summary>
    Public Property LpSPDevEn() As System.Nullable(Of Boolean)
        Get
            Return lSPDvEn
        End Get
        Set(ByVal value As System.Nullable(Of Boolean))
            lSPDvEn = value
            ' For Id 40 the flag maps onto the unit's level 2 alarm mode string: True gives
            ' AlarmWet and False gives Off.
            If Id = 40 Then
                If value IsNot Nothing Then
                    Select Case CBool(value)
                        Case True
                            BF315Unit.Level2AlarmMode = "AlarmWet"
                        Case False
                            BF315Unit.Level2AlarmMode = "Off"
                    End Select
                End If
            ElseIf Id = 41 Then
                ' This is the same mapping for Id 41, applied to the unit's level 3 alarm mode.
                If value IsNot Nothing Then
                    Select Case CBool(value)
                        Case True
                            BF315Unit.Level3AlarmMode = "AlarmWet"
                        Case False
                            BF315Unit.Level3AlarmMode = "Off"
                    End Select
                End If
            Else
                ' The loop's current state is read first, so the loop is written only when the
                ' value differs. With Nothing, the comparison yields Nothing, which If treats as
                ' false, so nothing is written.
                Dim enablestate As Boolean = moLoop.DEVEnable
                If enablestate <> value Then
                    moLoop.DEVEnable = CBool(value)
                End If
            End If
            ' VB names are case-insensitive, so this lower-case call reaches OnPropertyChanged.
            onpropertychanged("LpSPDevEn")
        End Set
    End Property

    Private lSPDvAu As Boolean
    ''' <summary>
    ''' For ordinary loops this sets both the deviation and the absolute audible flags to the same
    ''' value, so the two audible settings move together.
    ''' </summary>
    Public Property LpSPDevAud() As Boolean
        Get
            Return lSPDvAu
        End Get
        Set(ByVal value As Boolean)
            lSPDvAu = value

            ' For Id 40 and 41 the flag goes to the unit's level 2 or level 3 audible field, each
            ' written only when it differs.
            If Id = 40 Then
                If BF315Unit.Level2Audible <> value Then
                    BF315Unit.Level2Audible = value
                End If
                If BF315Unit.Level2Audible <> value Then
                    BF315Unit.Level2Audible = value
                End If
            ElseIf Id = 41 Then
                If BF315Unit.Level3Audible <> value Then
                    BF315Unit.Level3Audible = value
                End If
                If BF315Unit.Level3Audible <> value Then
                    BF315Unit.Level3Audible = value
                End If
            Else
                If moLoop.DEVAudible <> value Then
                    moLoop.DEVAudible = value
                End If
                If moLoop.ABSAudible <> value Then
                    moLoop.ABSAudible = value
                End If
            End If
            onpropertychanged("LpSPDevAud")
        End Set
    End Property

    Private lAbsLo As String
    Public Property AbsLow() As String
        Get
            Return lAbsLo
        End Get
        Set(ByVal value As String)
            lAbsLo = value
            OnPropertyChanged("AbsLow")
        End Set
    End Property
    Private lAbsHi As String
    Public Property AbsHigh() As String
        Get
            Return lAbsHi
        End Get
        Set(ByVal value As String)
            lAbsHi = value
            OnPropertyChanged("AbsHigh")
        End Set
    End Property

    Private lAbsEn As Boolean
    ''' <summary>
    ''' For Id 40 and 41 this drives the same unit alarm mode strings as LpSPDevEn, so either toggle
    ''' switches that level on or off. For other Ids it writes only the loop's absolute enable.
    ''' </summary>
    Public Property AbsEnabled() As Boolean
        Get
            Return lAbsEn
        End Get
        Set(ByVal value As Boolean)
            lAbsEn = value
            If Id = 40 Then
                ' The unit is written only when the mode would change. For example, value True
                ' with the mode already AlarmWet writes nothing, and value False with mode
                ' AlarmWet writes Off.
                If value And BF315Unit.Level2AlarmMode <> "AlarmWet" Then
                    BF315Unit.Level2AlarmMode = "AlarmWet"
                ElseIf Not value And BF315Unit.Level2AlarmMode <> "Off" Then
                    BF315Unit.Level2AlarmMode = "Off"
                End If
            ElseIf Id = 41 Then
                If value And BF315Unit.Level3AlarmMode <> "AlarmWet" Then
                    BF315Unit.Level3AlarmMode = "AlarmWet"
                ElseIf Not value And BF315Unit.Level3AlarmMode <> "Off" Then
                    BF315Unit.Level3AlarmMode = "Off"
                End If
            Else
                If moLoop.ABSEnable <> value Then
                    moLoop.ABSEnable = value
                End If
            End If
            OnPropertyChanged("AbsEnabled")
        End Set
    End Property


    ''' <summary>
    ''' The brush is stored and announced only; nothing in this class computes it.
    ''' </summary>
    Private lFillAbsEn As SolidColorBrush
    Public Property LpFillAbsEn() As SolidColorBrush
        Get
            Return lFillAbsEn
        End Get
        Set(ByVal value As SolidColorBrush)
            lFillAbsEn = value
            OnPropertyChanged("LpFillAbsEn")
        End Set
    End Property

    Private lAbsAu As Boolean
    ''' <summary>
    ''' This mirrors LpSPDevAud: it uses the same unit audible fields for Id 40 and 41, and for
    ''' other Ids it sets both loop audible flags, absolute first.
    ''' </summary>
    Public Property LpABSAUD() As Boolean
        Get
            Return lAbsAu
        End Get
        Set(ByVal value As Boolean)
            lAbsAu = value

            If Id = 40 Then
                If BF315Unit.Level2Audible <> value Then
                    BF315Unit.Level2Audible = value
                End If
                If BF315Unit.Level2Audible <> value Then
                    BF315Unit.Level2Audible = value
                End If
            ElseIf Id = 41 Then
                If BF315Unit.Level3Audible <> value Then
                    BF315Unit.Level3Audible = value
                End If
                If BF315Unit.Level3Audible <> value Then
                    BF315Unit.Level3Audible = value
                End If
            Else
                If moLoop.ABSAudible <> value Then
                    moLoop.ABSAudible = value
                End If
                If moLoop.DEVAudible <> value Then
                    moLoop.DEVAudible = value
                End If
            End If
            OnPropertyChanged("LpABSAUD")
        End Set
    End Property

    Private lNotEn As Boolean
    ''' <summary>
    ''' The notify toggle is routed like the others: to the unit's level 2 or level 3 notify flag
    ''' for Id 40 or 41, otherwise to the loop's notify flag, each written only on change.
    ''' </summary>
    Public Property LpNotiEn() As Boolean
        Get
            Return lNotEn
        End Get
        Set(ByVal value As Boolean)
            lNotEn = value
            If Id = 40 Then
                If value <> BF315Unit.Level2Notify Then
                    BF315Unit.Level2Notify = value
                End If
            ElseIf Id = 41 Then
                If value <> BF315Unit.Level3Notify Then
                    BF315Unit.Level3Notify = value
                End If
            Else
                If moLoop.NotifyEnabled <> value Then
                    moLoop.NotifyEnabled = value
                End If
            End If
            OnPropertyChanged("LpNotiEn")
        End Set
    End Property
    ''' <summary>
    ''' This is a string that is stored and announced; it writes nothing to the loop or unit.
    ''' </summary>
    Private lShutEn As String
    Public Property LpShutEn() As String
        Get
            Return lShutEn
        End Get
        Set(ByVal value As String)
            lShutEn = value
            OnPropertyChanged("LpShutEn")
        End Set
    End Property


    Private _LpType As String
    ''' <summary>
    ''' It raises no PropertyChanged, so bindings will not see a change made after they first read
    ''' it.
    ''' </summary>
    Public Property LpType() As String
        Get
            Return _LpType
        End Get
        Set(ByVal value As String)
            _LpType = value
        End Set
    End Property

#End Region

#Region "Interface"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every announcing setter calls this method. RaiseEvent does nothing when no handler is
    ''' attached.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
    ''' <summary>
    ''' All three edit methods are empty, so cancelling an edit restores nothing, and any loop or
    ''' unit write a setter already made stays in place.
    ''' </summary>
    Public Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit

    End Sub
    Public Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit

    End Sub
#End Region

    ''' <summary>
    ''' The toggle setters dereference the loop for Ids other than 40 and 41 and the unit for 40 and
    ''' 41, so each must be set for the rows that use it.
    ''' </summary>
    Public Sub New(ByVal lp As clsBF315Loop, ByVal unit As clsBF315Unit)
        moLoop = lp
        BF315Unit = unit
    End Sub
End Class
