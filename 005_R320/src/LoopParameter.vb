' Holds one loop's displayable values as a WPF-bindable object and supplies a value converter for
' XAML bindings. Most setters store the value and then raise PropertyChanged with the public
' property's name, so a bound view re-reads it, while LpId, LpType and LoopType store without
' notifying. Several public properties reach their backing fields through private pass-through
' properties, so both routes share the same state. The IEditableObject hooks are empty, so a
' grid's edits land directly in the properties. ExpandedConverter ignores its input toward the
' view and writes its ConverterParameter back toward the source.
Imports System.ComponentModel
Imports System.Windows.Data
Imports System.Globalization

Public Class LoopParameters
    Implements INotifyPropertyChanged, IEditableObject

    Private lId As Short
    ''' <summary>
    ''' Plain store with no change notification; a bound view keeps whatever value it read until
    ''' something else makes it re-read.
    ''' </summary>
    Public Property LpId() As Short
        Get
            Return lId
        End Get
        Set(ByVal value As Short)
            lId = value
        End Set
    End Property

    ''' <summary>
    ''' Private pass-through to _lname; LpName reads and writes through it, so either route changes
    ''' the same field.
    ''' </summary>
    Private Property lname() As String
        Get
            Return _lname
        End Get
        Set(value As String)
            _lname = value
        End Set
    End Property
    Private _lname As String
    ''' <summary>
    ''' The notification is raised after the field is written, so handlers reading LpName already
    ''' see the new value.
    ''' </summary>
    Property LpName() As String
        Get
            Return lname
        End Get

        Set(ByVal value As String)
            lname = value
            OnPropertyChanged("LpName")
        End Set
    End Property
    Private lPV As String
    Property LpPVs() As String
        Get
            Return lPV
        End Get
        Set(ByVal value As String)
            lPV = value
            OnPropertyChanged("LpPVs")
        End Set
    End Property
    Private lSP As String
    Property LpSPs() As String

        Get
            Return lSP
        End Get
        Set(ByVal value As String)
            lSP = value
            OnPropertyChanged("LpSPs")
        End Set
    End Property
   
    Private lMode As String
    Property LpMode() As String
        Get
            Return lMode
        End Get
        Set(ByVal value As String)
            lMode = value
            OnPropertyChanged("LpMode")
        End Set
    End Property
    Private lUnits As String
    Property LpUnits() As String
        Get
            Return lUnits
        End Get
        Set(ByVal value As String)
            lUnits = value
            OnPropertyChanged("LpUnits")
        End Set
    End Property
    Private lOutput As String
    Property LpOutput() As String
        Get
            Return lOutput
        End Get
        Set(ByVal value As String)
            lOutput = value
            OnPropertyChanged("LpOutput")
        End Set
    End Property

    Private Property lrefmode() As clsBF315Loop.ContMode
        Get
            Return _lrefmode
        End Get
        Set(value As clsBF315Loop.ContMode)
            _lrefmode = value
        End Set
    End Property
    Private _lrefmode As clsBF315Loop.ContMode
    ''' <summary>
    ''' Stored via the private lrefmode wrapper before notifying, so handlers see the new
    ''' clsBF315Loop.ContMode value.
    ''' </summary>
    Property LpRefMode() As clsBF315Loop.ContMode
        Get
            Return lrefmode
        End Get
        Set(ByVal value As clsBF315Loop.ContMode)
            lrefmode = value
            OnPropertyChanged("LpRefMode")
        End Set
    End Property
    Private Property lcscfrom() As String
        Get
            Return _lcscfrom
        End Get
        Set(value As String)
            _lcscfrom = value
        End Set
    End Property
    Private _lcscfrom As String
    Property CscFromLpName() As String
        Get
            Return lcscfrom
        End Get
        Set(ByVal value As String)
            lcscfrom = value
            OnPropertyChanged("CscFromLpName")
        End Set
    End Property

    Private Property isExpand() As Boolean
        Get
            Return _isExpand
        End Get
        Set(value As Boolean)
            _isExpand = value
        End Set
    End Property
    ''' <summary>
    ''' Starts True, so a new instance reports itself as expanded until IsExpanded is set to False.
    ''' </summary>
    Private _isExpand As Boolean = True
    Public Property IsExpanded As Boolean
        Get
            Return isExpand
        End Get
        Set(ByVal value As Boolean)
            isExpand = value
            OnPropertyChanged("IsExpanded")
        End Set
    End Property
    Private _LpType As String
    ''' <summary>
    ''' Stored without notification, unlike the neighbouring string properties.
    ''' </summary>
    Public Property LpType As String

        Get
            Return _LpType
        End Get
        Set(ByVal value As String)
            _LpType = value
        End Set
    End Property
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private _LoopType As clsBF315Loop.LpType

    ''' <summary>
    ''' Separate from the string LpType; setting one leaves the other unchanged.
    ''' </summary>
    Public Property LoopType As clsBF315Loop.LpType
        Get
            Return _LoopType
        End Get
        Set(ByVal value As clsBF315Loop.LpType)
            _LoopType = value
        End Set
    End Property
    ''' <summary>
    ''' The name must match the public property name exactly, because WPF bindings compare it with
    ''' their path; any other string leaves the bound view showing the old value.
    ''' </summary>
    Protected Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' No snapshot is taken here, so CancelEdit has nothing to restore and values already set stay
    ''' in place.
    ''' </summary>
    Sub BeginEdit() Implements IEditableObject.BeginEdit
    End Sub

    Sub CancelEdit() Implements IEditableObject.CancelEdit
    End Sub

    Sub EndEdit() Implements IEditableObject.EndEdit
    End Sub
End Class

Public Class ExpandedConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns Nothing for every input, so the bound target receives null whatever the source value
    ''' or parameter.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Nothing
    End Function

    ''' <summary>
    ''' Discards the value coming from the view and returns the ConverterParameter, so the source is
    ''' set to that parameter, or Nothing when none is given.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targettype As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return parameter
    End Function
End Class
