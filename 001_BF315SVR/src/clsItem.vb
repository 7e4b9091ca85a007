' Holds one record of unit and loop numbers, a timestamp, a current value and an active flag,
' exposed through read-write properties that store whatever they are given with no range checks.
Option Strict Off
Option Explicit On

Public Class clsItem
	Private UnitNumber As Integer
	Private LoopNumber As Integer
	Private Time As Date
	Private CurrVal As Double
	Private bActive As Boolean
	
	
	''' <summary>
	''' Unit and loop both start at 255 and the item starts inactive; Timestamp and CurrentValue
	''' keep their type defaults until set.
	''' </summary>
	Public Sub New()
		UnitNumber = 255
		LoopNumber = 255
		bActive = False
	End Sub
	
	Public Property Unit() As Integer
		Get
			Unit = UnitNumber
		End Get
		Set
			UnitNumber = Value
		End Set
	End Property
	
	Public Property Lp() As Integer
		Get
			Lp = LoopNumber
		End Get
		Set
			LoopNumber = Value
		End Set
	End Property
	
    Public Property Timestamp() As Date
        Get
            Timestamp = Time
        End Get
        Set(ByVal value As Date)
            Time = value
        End Set
    End Property

    Public Property CurrentValue() As Double
        Get
            CurrentValue = CurrVal
        End Get
        Set(ByVal Value As Double)
            CurrVal = Value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Active = bActive
        End Get
		Set
			bActive = Value
		End Set
	End Property
End Class
