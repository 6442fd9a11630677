Friend Module Util

#Region "Public Constants"
    ''' <summary>
    ''' Event types are distinct powers of two, so they can be combined and tested as a bit mask.
    ''' EV_TYPE_GENERIC is 32768.
    ''' </summary>
    Public Const EV_TYPE_X10 As Integer = 1 ' Device status changed indirectly via X10
    Public Const EV_TYPE_LOG As Integer = 2 ' New message logged
    Public Const EV_TYPE_STATUS_CHANGE As Integer = 4 ' Device status changed directly by user
    Public Const EV_TYPE_AUDIO As Integer = 8 ' Audio callback
    Public Const EV_TYPE_X10_TRANSMIT As Integer = 16 ' X10 transmit callback
    Public Const EV_TYPE_CONFIG_CHANGE As Integer = 32 ' Device was added/deleted/updated
    Public Const EV_TYPE_STRING_CHANGE As Integer = 64 ' A characters value changed
    Public Const EV_TYPE_SPEAKER_CONNECT As Integer = 128 ' A speaker has just been connected
    Public Const EV_TYPE_CALLER_ID As Integer = 256 ' A caller id message has just been received
    Public Const EV_TYPE_ZWAVE As Integer = 512 ' Zwave controller messages
    Public Const EV_TYPE_VALUE_CHANGE As Integer = 1024 ' Generic: A device value has changed, useful for when a device is not status or value based like strings, thermostats and x10. Value based like others but that is far to recent to change all OVER again.
    Public Const EV_TYPE_GENERIC As Integer = 2 ^ 15

    ' Control characters of the panel protocol: vbSTX ends every message, vbETX separates fields.
    Public Const vbSTX As String = ChrW(2)
    Public Const vbETX As String = ChrW(3)
    Public Const vbEOT As String = ChrW(4)
    Public Const vbACK As String = ChrW(6)
    Public Const vbBEL As String = ChrW(7)

    ''' <summary>
    ''' DebugLevel values: iNORMAL (0) logs to the host's log; any other level logs to the file.
    ''' </summary>
    Public Enum ShowLogTypes
        iNORMAL = 0
    End Enum


#End Region


    ''' <summary>
    ''' The root element is left open here and closed by GenFooter, so both must wrap every
    ''' generated config.
    ''' </summary>
    Public Function GenHeader() As String

        Dim Header As String

        Header = "<?xml version=""1.0"" encoding=""utf-16""?> " &
            "<ArrayOfAnyType xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" " &
            "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">"

        Return Header

    End Function

    Public Function GenFooter() As String

        Return "</ArrayOfAnyType>"

    End Function

    ''' <summary>
    ''' Returns a value from 0 up to Int32.MaxValue - 1, never negative.
    ''' </summary>
    Private Ran As New Random

    Public Function GenID() As Int32

        Return Ran.Next()

    End Function

    ''' <summary>
    ''' A relative FilePath resolves against the current working directory. Only a variable that is
    ''' the entire content of an element, with no spaces, is matched, and lower-case names stay as
    ''' plain text.
    ''' </summary>
    Public Function LoadXMLFromFile(ByVal FilePath As String, ByRef Generator As ConfigGenerator) As String

        Dim XMLReader As New System.IO.StreamReader(FilePath)

        Dim ModXML As String = XMLReader.ReadToEnd

        XMLReader.Close()

        Dim Match As Text.RegularExpressions.Match
        Dim Replacement As String

        'Parse the document searching for any string matching >$[A-Z0-9_]*<
        '$[A-Z0-9_]* should be a variable name that needs to be handled and substituted with predefined values.
        'Only capital letters are allowed.  This library will search for the variable name provided in the document.

        For Each Match In Text.RegularExpressions.Regex.Matches(ModXML, ">\$[A-Z0-9_]*<")

            ' Matches come from the unmodified text in document order. Each replaces only the first
            ' occurrence still left of the whole match, brackets included, so a repeated name gets
            ' one value per place and $HEIGHT leaves $HEIGHT_LESS_60 alone.
            Replacement = Match.Value

            'Chops off odd caracters and ensures no whitespace is left.
            Replacement = Replacement.Trim("<"c).Trim(">"c).Trim()

            'Replace the matched variable name in the XML string with the substituted value provided by the passed generator.
            ModXML = Replace(ModXML, Match.Value, ">" & Generator.HandleVar(Replacement) & "<", 1, 1)


        Next

        'Return the modified XML with substitutions.
        Return ModXML

    End Function


End Module
