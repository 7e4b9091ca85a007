Partial Module PublicData

    ''' <summary>
    ''' The setpoint a cascade profile gives for the output of the loop that drives it. Profile is a
    ''' table of "input|output;" pairs with inputs ascending, for example "0|10;50|20;100|40;". An
    ''' input at or below the first point returns the first output, one above the last point the
    ''' last output, and in between the outputs are interpolated; every result is clamped to
    ''' SPLow..SPHigh. A table without '|' or one that fails to parse returns SPLow. The unit's
    ''' controller computes the same curve, so the cascade views, the pump gauge and the preview
    ''' draw what the unit will do.
    ''' </summary>
    Public Function CalcCascadeSP(Profile As String, OutPct As Single, SPLow As Single, SPHigh As Single) As Single
        Dim vPrevIn As Single
        Dim vPrevOut As Single = 0.0
        Dim vNextIn As Single
        Dim vNextOut As Single
        Dim vTemp As String
        Dim vPos As Integer

        Try
            vTemp = Profile
            vPos = InStr(vTemp, "|")
            If vPos > 1 Then
                vPrevIn = CSng(Left(vTemp, vPos - 1))
                vTemp = Right(vTemp, Len(vTemp) - vPos)
                vPos = InStr(vTemp, ";")
                If vPos > 1 Then
                    vPrevOut = CSng(Left(vTemp, vPos - 1))
                    vTemp = Right(vTemp, Len(vTemp) - vPos)
                End If
            Else
                Return SPLow
            End If

            If OutPct <= vPrevIn Then Return ClampSP(vPrevOut, SPLow, SPHigh)

            Do
                vPos = InStr(vTemp, "|")
                If vPos > 1 Then
                    vNextIn = CSng(Left(vTemp, vPos - 1))
                    vTemp = Right(vTemp, Len(vTemp) - vPos)
                    vPos = InStr(vTemp, ";")
                    If vPos > 1 Then
                        vNextOut = CSng(Left(vTemp, vPos - 1))
                        vTemp = Right(vTemp, Len(vTemp) - vPos)
                    End If
                Else
                    Return ClampSP(vPrevOut, SPLow, SPHigh)
                End If

                If OutPct >= vPrevIn And OutPct <= vNextIn Then
                    Dim vXVar As Single = vPrevOut + (vNextOut - vPrevOut) * (OutPct - vPrevIn) / (vNextIn - vPrevIn)
                    Return ClampSP(vXVar, SPLow, SPHigh)
                End If
                vPrevIn = vNextIn
                vPrevOut = vNextOut
            Loop
        Catch ex As Exception
            If Logger IsNot Nothing Then
                Logger.LogEvent(clsQUAVOVEXEventLogger.LogType.ERR, clsQUAVOVEXEventLogger.LogTargets.FILE,
                                "Error in Profile evaluation " + ex.ToString())
            End If
            Return SPLow
        End Try
    End Function

    Private Function ClampSP(v As Single, SPLow As Single, SPHigh As Single) As Single
        If v < SPLow Then Return SPLow
        If v > SPHigh Then Return SPHigh
        Return v
    End Function

    ''' <summary>
    ''' The setpoint dialog of a gas loop (13 to 22): the number pad placed at sender, limited to the
    ''' loop's setpoint range; OK sends the new setpoint to the unit.
    ''' </summary>
    Public Sub DoChangeGasSPDialog(ByVal sender As Object, ByVal unit As clsBF315Unit, ByVal LpNum As Integer)
        Dim Num As New WinNum(sender, False, False)
        Num.SetExistingValue(unit.Loops(LpNum).LpName, unit.Loops(LpNum).SetPoint)
        Num.SetLimits(unit.Loops(LpNum).SPLowLimit, unit.Loops(LpNum).SPHighLimit)
        If Num.ShowDialog() = True Then
            unit.ChangeSetpoint(LpNum, Num.ReturnValue)
        End If
    End Sub

End Module
