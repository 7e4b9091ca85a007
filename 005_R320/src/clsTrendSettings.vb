''' <summary>
''' Holds trend display settings for twelve slots, indexed 0 to 11, in parallel arrays: a high and
''' low display limit, a color, a selected loop number and a trend parameter per slot. A single
''' vertical axis mode is shared by all slots. Each indexed property reads or writes the same
''' position of its own array, so a caller keeps one slot consistent by using the same Position
''' across properties.
''' </summary>
Public Class clsTrendSettings
    Implements IDisposable

    ''' <summary>
    ''' Each array has upper bound 11 and so holds 12 entries; a Position outside 0 to 11 makes any
    ''' indexed property throw IndexOutOfRangeException.
    ''' </summary>
    Private Shadows miSelLoop(11) As Integer
    Private Shadows msDispHi(11) As Single
    Private Shadows msDispLo(11) As Single
    Private Shadows mcColor(11) As System.Drawing.Color
    Private Shadows miVertAxisMode As Integer
    Private Shadows miTrendParam(11) As Integer

    ''' <summary>
    ''' As the Default property, this is what indexing the object itself reaches, so settings(3)
    ''' reads or writes msDispHi(3).
    ''' </summary>
    Default Public Property DisplayHigh(ByVal Position As Integer) As Single
        Get
            DisplayHigh = msDispHi(Position)
        End Get
        Set(ByVal value As Single)
            msDispHi(Position) = value
        End Set
    End Property


    Public Property DisplayLow(ByVal Position As Integer) As Single
        Get
            DisplayLow = msDispLo(Position)
        End Get
        Set(ByVal Value As Single)
            msDispLo(Position) = Value
        End Set
    End Property

    Public Property DisplayColor(ByVal Position As Integer) As System.Drawing.Color
        Get
            DisplayColor = mcColor(Position)
        End Get
        Set(ByVal Value As System.Drawing.Color)
            mcColor(Position) = Value
        End Set
    End Property

    Public Property SelectedLoopNumber(ByVal Position As Integer) As Integer
        Get
            SelectedLoopNumber = miSelLoop(Position)
        End Get
        Set(ByVal Value As Integer)
            miSelLoop(Position) = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other properties this is one value, not indexed by Position.
    ''' </summary>
    Public Property VerticalAxisMode() As Integer
        Get
            VerticalAxisMode = miVertAxisMode
        End Get
        Set(ByVal value As Integer)
            miVertAxisMode = value
        End Set
    End Property

    Public Property TrendParam(ByVal Position As Integer) As Integer
        Get
            TrendParam = miTrendParam(Position)
        End Get
        Set(ByVal Value As Integer)
            miTrendParam(Position) = Value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Sub SaveTrendParams()

    End Sub

    Public Sub ReadTrendparams()

    End Sub


#Region " IDisposable Support "
    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
