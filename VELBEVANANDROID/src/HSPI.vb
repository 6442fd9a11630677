' Implements a plug-in object whose members the host calls. RegisterCallback must run first: it
' keeps the callback object and the host interface obtained from it in hs. InitIO then fills the
' link, linktext and page_title fields and registers a configuration link through hs, ignoring any
' failure. Capabilities reports only the I/O flag, and AccessLevel returns 1 or 2 depending on a
' registry lookup. Most other members report no support, return empty strings or do nothing, and
' GenPage returns a fixed message.
Imports System
Imports System.Text
Imports Microsoft.Win32
''' <summary>
''' Inheriting MarshalByRefObject lets a caller in another application domain use this instance
''' through a proxy instead of a copy.
''' </summary>
<System.Serializable()> Public Class HSPI
    Inherits MarshalByRefObject


    Public Const IFACE_NAME As String = "HSTouch Android"

    Public callback As Object
    Public hs As Object
    Public InterfaceVersion As Short

    ''' <summary>
    ''' Each CA_ value is a distinct bit, so several could be OR'd into one mask; Capabilities
    ''' returns only CA_IO.
    ''' </summary>
    Private Const CA_X10 As Short = &H1
    Private Const CA_IR As Short = &H2
    Private Const CA_IO As Short = &H4
    Private Const CA_THERM As Short = &H10
    Private Const CA_MUSIC As Short = &H20

    ''' <summary>
    ''' Distinct bit values, so several event types can be combined in a single mask.
    ''' </summary>
    Private Const EV_TYPE_X10 As Integer = &H1
    Private Const EV_TYPE_LOG As Integer = &H2
    Private Const EV_TYPE_STATUS_CHANGE As Integer = &H4
    Private Const EV_TYPE_AUDIO As Integer = &H8
    Private Const EV_TYPE_X10_TRANSMIT As Integer = &H10
    Private Const EV_TYPE_CONFIG_CHANGE As Integer = &H20
    Private Const EV_TYPE_STRING_CHANGE As Integer = &H40
    Private Const EV_TYPE_SPEAKER_CONNECT As Integer = &H80
    Private Const EV_TYPE_CALLER_ID As Integer = &H100
    Private Const EV_TYPE_ZWAVE As Integer = &H200
    Private Const EV_TYPE_VALUE_CHANGE As Integer = &H400
    Private Const EV_TYPE_GENERIC As Integer = &H8000


    ''' <summary>
    ''' InterfaceStatus always returns ERR_NONE.
    ''' </summary>
    Public Const ERR_NONE As Short = 0
    Public Const ERR_SEND As Short = 1
    Public Const ERR_INIT As Short = 2


    ''' <summary>
    ''' These three are assigned in InitIO just before the config link is registered.
    ''' </summary>
    Public link As String
    Public linktext As String
    Public page_title As String

    Function Capabilities() As Integer
        ' called once, when the plug-in is initialized, so that HomeSeer can see what this plug-in can do
        Return CA_IO
    End Function

    ReadOnly Property Name As String
        Get
            ' This should return the same name provided incoming on any call
            Return "HSTouch Android"
        End Get
    End Property

    ''' <summary>
    ''' Calls are late-bound, so frm must expose GetHSIface at run time. If that returns Nothing,
    ''' InterfaceVersion stays 0 and hs stays Nothing, so the later RegisterConfigLink call in
    ''' InitIO throws and is caught there.
    ''' </summary>
    Sub RegisterCallback(ByRef frm As Object)
        callback = frm
        hs = frm.GetHSIface()
        If hs Is Nothing Then
            Exit Sub
        End If
        InterfaceVersion = hs.InterfaceVersion
    End Sub

    Function InterfaceStatus() As Short
        Return ERR_NONE
    End Function


    ''' <summary>
    ''' Returns 1 only when the registry model matches one of the fixed values; a missing key or
    ''' value gives 2.
    ''' </summary>
    Public Function AccessLevel() As Short
        If IsHomeTrollerFunc() Then
            Return 1
        End If
        Return 2
    End Function
    Private Function IsHomeTrollerFunc() As Boolean
        Dim regkey As RegistryKey
        Dim model As String = ""
        Const keyname As String = "SYSTEM\CurrentControlSet\Control\WindowsEmbedded\RunTimeID"

        ' If the key is absent, OpenSubKey returns Nothing and GetValue throws. A non-string value
        ' makes CType throw. Either exception is caught, model stays "" and the comparison below
        ' fails.
        Try
            regkey = Registry.LocalMachine.OpenSubKey(keyname, False)
            model = CType(regkey.GetValue("DeviceModel"), String)
        Catch ex As Exception

        End Try

        ' Any one of the three exact matches returns True.
        If model = "{10000000-0000-0000-0000-000000000003}" Or model = "{10000000-0000-0000-0000-000000000004}" Or model = "{10000000-0000-0000-0000-000000000005}" Then
            Return True
        End If

        Return False
    End Function

    ReadOnly Property SupportsHS2 As Boolean
        Get
            Return True
        End Get
    End Property

    Sub SetIOEx(ByVal dv As Object, ByVal housecode As String, ByVal devicecode As String, ByVal command As Short, ByVal brightness As Short, ByVal data1 As Short, ByVal data2 As Short, ByVal voice_command As String, ByVal host As String)

    End Sub

    ''' <summary>
    ''' The port argument is never read, and the method returns "" on every path.
    ''' </summary>
    Function InitIO(ByRef port As Integer) As String

        link = "HSTouchAndroid_config"
        linktext = "HSTouchAndroid"
        page_title = "HSTouch Android Configuration"

        Try
            ' Me is passed so the registration refers to this instance; any exception, including
            ' one caused by hs being Nothing, is discarded.
            hs.RegisterConfigLink(Me, "HSTouch Android")
        Catch ex As Exception
            ' Do Nothing

        End Try

        Return ""
    End Function
    Sub ShutdownIO()
    End Sub

    ReadOnly Property SupportsConfigDevice2 As Boolean
        Get
            Return False
        End Get
    End Property

    ReadOnly Property SupportsConditionUI As Boolean
        Get
            Return False
        End Get
    End Property
    Function ConditionUI(ByRef cond_num As Short) As String
        Return ""
    End Function
    Function ConditionUIFormat(ByRef cond_str As String) As String
        Return "Invalid/Unknown condition string passed to ConditionUIFormat."
    End Function
    ' this method only called if UI was added to the conditions UI by the plugin

    Function ConditionCheck(ByRef cond_str As String) As Boolean

    End Function
    ReadOnly Property SupportsTriggerUI As Boolean
        Get
            Return False
        End Get
    End Property

    Function TriggerUI(ByRef trig_str As String) As String
        Return ""
    End Function

    Function TriggerUIFormat(ByRef trig As String) As String
        Return ""
    End Function
    Function ValidateTriggerUI(ByRef trigstr As String) As String
        Return ""
    End Function
    ReadOnly Property SupportsActionUI As Boolean
        Get
            Return False
        End Get
    End Property
    Function ActionUI(ByRef action_str As String) As String
        Return ""
    End Function
    Function ActionUIFormat(ByRef action As String) As String
        Return ""
    End Function
    Function ValidateActionUI(ByRef actionstr As String) As String
        Return ""
    End Function
    Sub TriggerAction(ByRef actionstr As String)

    End Sub

    ReadOnly Property SupportsExtendedButtons As Boolean
        Get
            Return False
        End Get
    End Property
    Sub ButtonPress(ByRef button_name As String)

    End Sub
    Sub ButtonPressEx(ByRef button_name As String, ByRef dv As Object)

    End Sub

    ''' <summary>
    ''' The lnk argument is ignored, and On Error Resume Next skips any error in the steps below, so
    ''' a fixed message always comes back.
    ''' </summary>
    Function GenPage(Optional ByRef lnk As String = "") As String
        Dim stb As New StringBuilder
        On Error Resume Next

        stb.Append("Nothing to configure for this plug-in.")
        Return stb.ToString()
    End Function

    Function PagePut(ByRef data As String) As String
        Return ""
    End Function

End Class
