' Holds one step of a function profile as a step identifier plus four text values, for binding to
' views that listen for changes. The setters for StepText, EFT, SP and Action store the new value
' first and then call OnPropertyChanged with the property's own name, so listeners that read the
' property get the new value.
Imports System.ComponentModel

''' <summary>
''' This class handles the function profile parameters
''' </summary>

Public Class ProfileParameters
    Implements INotifyPropertyChanged
    Implements IEditableObject

    Public Sub New()

    End Sub

    Private iStep As String = ""
    ''' <summary>
    ''' These fields start as Nothing, unlike iStep, so their getters return Nothing until they are
    ''' first set.
    ''' </summary>
    Private sEFT, sSP, sAct, sStxt As String

    Public Property StepID As String
        Get
            Return iStep
        End Get
        Set(value As String)
            iStep = value
        End Set
    End Property

    Public Property StepText As String
        Get
            Return sStxt
        End Get
        Set(value As String)
            sStxt = value
            OnPropertyChanged("StepText")
        End Set
    End Property

    Public Property EFT As String
        Get
            Return sEFT
        End Get
        Set(value As String)
            sEFT = value
            OnPropertyChanged("EFT")
        End Set
    End Property

    Public Property SP As String
        Get
            Return sSP
        End Get
        Set(value As String)
            sSP = value
            OnPropertyChanged("SP")
        End Set
    End Property

    Public Property Action As String
        Get
            Return sAct
        End Get
        Set(value As String)
            sAct = value
            OnPropertyChanged("Action")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal name As String)
        ' RaiseEvent does nothing when no handler is attached, so the setters also work when
        ' nothing is bound.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Public Sub BeginEdit() Implements IEditableObject.BeginEdit

    End Sub

    Public Sub CancelEdit() Implements IEditableObject.CancelEdit

    End Sub

    Public Sub EndEdit() Implements IEditableObject.EndEdit

    End Sub
End Class
