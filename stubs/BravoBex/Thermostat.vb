' Thermostat plug-in stand-in: a small thermostat plug-in (capability 16) that the BravoBex
' stand-in loads, with the members the server's thermostat commands call. Its thermostat is a
' small state that the CmdSet* calls really change and the Get* calls read back; the room's
' temperature is [Thermostat] Temperature in the host's settings.ini.

Public Class ThermostatPlugin
    Private Class Stat
        Public Name As String
        Public Location As String
        Public HeatSet As Double
        Public CoolSet As Double
        Public Mode As Integer ' 0 off, 1 heat, 2 cool, 3 auto
        Public Fan As Integer ' 0 auto, 1 on
        Public Hold As Integer
    End Class

    Private ReadOnly Stats As New List(Of Stat) From {New Stat With {.Name = "Hall", .Location = "Downstairs", .HeatSet = 68, .CoolSet = 76, .Mode = 3}}
    Private hs As Object

    Public ReadOnly Property Name As String = "Stand-in Thermostat"

    Public Function Capabilities() As Integer
        Return 16
    End Function

    Public Function AccessLevel() As Short
        Return 1
    End Function

    Public Sub RegisterCallback(ByRef frm As Object)
        hs = frm.GetHSIface()
    End Sub

    Public Function InitIO(ByVal port As Integer) As String
        Return ""
    End Function

    Public Sub ShutdownIO()
    End Sub

    ''' <summary>
    ''' The thermostat, or an exception for a number that names none (a thermostat has one sensor).
    ''' </summary>
    Private Function GetStat(ByVal t As Integer, Optional ByVal s As Integer = 1) As Stat
        If t < 1 Or t > Stats.Count Or s <> 1 Then Throw New ArgumentOutOfRangeException("t", "No thermostat " & t & "/" & s)
        Return Stats(t - 1)
    End Function

    Public Function NThermostats() As Integer
        Return Stats.Count
    End Function

    Public Function ThermName(ByVal t As Integer) As String
        Return GetStat(t).Name
    End Function

    Public Function ThermLoc(ByVal t As Integer) As String
        Return GetStat(t).Location
    End Function

    Public Function NTemps(ByVal t As Integer) As Integer
        Return 1
    End Function

    Public Function SupportsCoolSet(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return True
    End Function

    Public Function SupportsDirect(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return True
    End Function

    Public Function SupportsHold(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return True
    End Function

    Public Function SupportsHoldOverride(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return False
    End Function

    Public Function SupportsAux(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return False
    End Function

    Public Function SupportsOperating(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return True
    End Function

    Public Function NumSetBacks(ByVal t As Integer, ByVal s As Integer) As Integer
        Return 0
    End Function

    Public Function GetTemp(ByVal t As Integer, ByVal s As Integer) As Double
        GetStat(t, s)
        Return hs.GetINISetting("Thermostat", "Temperature", "70", "settings.ini")
    End Function

    Public Function GetHeatSet(ByVal t As Integer, ByVal s As Integer) As Double
        Return GetStat(t, s).HeatSet
    End Function

    Public Function GetCoolSet(ByVal t As Integer, ByVal s As Integer) As Double
        Return GetStat(t, s).CoolSet
    End Function

    Public Function GetModeSet(ByVal t As Integer, ByVal s As Integer) As Integer
        Return GetStat(t, s).Mode
    End Function

    Public Function GetFanMode(ByVal t As Integer, ByVal s As Integer) As Integer
        Return GetStat(t, s).Fan
    End Function

    Public Function GetHoldMode(ByVal t As Integer, ByVal s As Integer) As Integer
        Return GetStat(t, s).Hold
    End Function

    ''' <summary>
    ''' 1 heating, 2 cooling, 0 idle, from the mode, the set points and the temperature.
    ''' </summary>
    Public Function GetCurrentMode(ByVal t As Integer, ByVal s As Integer) As Integer
        Dim st As Stat = GetStat(t, s), temp As Double = GetTemp(t, s)
        If (st.Mode = 1 Or st.Mode = 3) And temp < st.HeatSet Then Return 1
        If (st.Mode = 2 Or st.Mode = 3) And temp > st.CoolSet Then Return 2
        Return 0
    End Function

    Public Function GetCurrentFan(ByVal t As Integer, ByVal s As Integer) As Integer
        Return If(GetStat(t, s).Fan = 1 Or GetOperating(t, s), 1, 0)
    End Function

    Public Function GetOperating(ByVal t As Integer, ByVal s As Integer) As Boolean
        Return GetCurrentMode(t, s) <> 0
    End Function

    ''' <summary>
    ''' The CmdSet* calls answer 0 when done and -1 for a value they do not take; a thermostat they
    ''' do not know throws.
    ''' </summary>
    Public Function CmdSetHeat(ByVal t As Integer, ByVal value As Double, ByVal s As Integer) As Integer
        Return SetIf(t, s, value <= GetCoolSet(t, s), Sub(st) st.HeatSet = value)
    End Function

    Public Function CmdSetCool(ByVal t As Integer, ByVal value As Double, ByVal s As Integer) As Integer
        Return SetIf(t, s, value >= GetHeatSet(t, s), Sub(st) st.CoolSet = value)
    End Function

    Public Function CmdSetMode(ByVal t As Integer, ByVal value As Integer, ByVal s As Integer) As Integer
        Return SetIf(t, s, value <= 3, Sub(st) st.Mode = value)
    End Function

    Public Function CmdSetFan(ByVal t As Integer, ByVal value As Integer, ByVal s As Integer) As Integer
        Return SetIf(t, s, value <= 1, Sub(st) st.Fan = value)
    End Function

    Public Function CmdSetHold(ByVal t As Integer, ByVal value As Integer, ByVal s As Integer) As Integer
        Return SetIf(t, s, value <= 1, Sub(st) st.Hold = value)
    End Function

    Private Function SetIf(ByVal t As Integer, ByVal s As Integer, ByVal ok As Boolean, ByVal change As Action(Of Stat)) As Integer
        If Not ok Then Return -1
        change(GetStat(t, s))
        Return 0
    End Function
End Class
