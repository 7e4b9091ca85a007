''' <summary>
''' Where the sensor-slot menus read the optical DO probes: module 9 holds them on devices 0 to 3,
''' one per sensor slot (the same pairs RefreshSensors reads).
''' </summary>
Module m_Reports
    Public Const PROBE_TYPE1 As Integer = 9
    Public Const PROBE_TYPE2 As Integer = 9
    Public Const PROBE_TYPE3 As Integer = 9
    Public Const PROBE_TYPE4 As Integer = 9
    Public Const LOOP_1 As Integer = 0
    Public Const LOOP_2 As Integer = 1
    Public Const LOOP_3 As Integer = 2
    Public Const LOOP_4 As Integer = 3
End Module
