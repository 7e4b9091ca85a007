' Holds one step's data for a bound grid or list: a step number, an operation text, five free-text
' step parameters and a step text. Every string property's setter stores its value and then raises
' PropertyChanged with its own name, so a bound view refreshes. The StepID setter only stores its
' value. The IEditableObject methods are empty, so an editing grid's edits take effect at once and
' cannot be rolled back through this object.
Imports System.ComponentModel

Public Class UltCascParameters
    Implements INotifyPropertyChanged, IEditableObject
    Private iStep As Int32
    ''' <summary>
    ''' Backing fields for the string properties; each is Nothing until its property is first
    ''' assigned.
    ''' </summary>
    Private sOP, sSP1, sSP2, sSP3, sSP4, sSP5, sSTxt As String
    Public Property StepText As String
        Get
            Return Me.sSTxt
        End Get
        Set(value As String)
            sSTxt = value
            Me.OnPropertyChanged("StepText")
        End Set
    End Property
    ''' <summary>
    ''' The setter raises no PropertyChanged, so a change made in code is not pushed to a bound
    ''' view.
    ''' </summary>
    Public Property StepID As Int32
        Get
            Return iStep
        End Get
        Set(value As Int32)
            iStep = value
        End Set
    End Property
    Public Property Operation As String
        Get
            Return Me.sOP
        End Get
        Set(value As String)
            sOP = value
            Me.OnPropertyChanged("Operation")
        End Set
    End Property
    Public Property StepParameter1 As String
        Get
            Return Me.sSP1
        End Get
        Set(value As String)
            sSP1 = value
            Me.OnPropertyChanged("StepParameter1")
        End Set
    End Property
    Public Property StepParameter2 As String
        Get
            Return Me.sSP2
        End Get
        Set(value As String)
            sSP2 = value
            Me.OnPropertyChanged("StepParameter2")
        End Set
    End Property
    Public Property StepParameter3 As String
        Get
            Return Me.sSP3
        End Get
        Set(value As String)
            sSP3 = value
            Me.OnPropertyChanged("StepParameter3")
        End Set
    End Property
    Public Property StepParameter4 As String
        Get
            Return Me.sSP4
        End Get
        Set(value As String)
            sSP4 = value
            Me.OnPropertyChanged("StepParameter4")
        End Set
    End Property
    Public Property StepParameter5 As String
        Get
            Return Me.sSP5
        End Get
        Set(value As String)
            sSP5 = value
            Me.OnPropertyChanged("StepParameter5")
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed must match the property name exactly, or bindings on that property will not
    ''' refresh.
    ''' </summary>
    Protected Sub OnPropertyChanged(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ''' <summary>
    ''' With these three left empty, CancelEdit from a grid keeps whatever values were already
    ''' assigned.
    ''' </summary>
    Sub BeginEdit() Implements System.ComponentModel.IEditableObject.BeginEdit

    End Sub

    Sub CancelEdit() Implements System.ComponentModel.IEditableObject.CancelEdit

    End Sub

    Sub EndEdit() Implements System.ComponentModel.IEditableObject.EndEdit

    End Sub
End Class
