''' <summary>
''' Layout generator for a touch panel. Flags, size and the icon counter are kept in fields and read
''' by HandleVar during each template substitution.
''' </summary>
Public Class NeonBlueConfigGenerator
    Inherits ConfigGenerator

    Private HasDeviceScreen As Boolean = False
    Private HasEventsScreen As Boolean = False
    Private HasMusicScreen As Boolean = False
    Private HasThermostatScreen As Boolean = False
    Private HasWeatherScreen As Boolean = False
    Private ScreenWidth As Integer = 0
    Private ScreenHeight As Integer = 0
    Private NumPages As Integer = 0
    Public Const MaxHeight As Int32 = 480
    Public Const MaxWidth As Int32 = 640

    ''' <summary>
    ''' Icon counter for the main page. Only GetMainPageIconTop advances it, so each icon's
    ''' $MAIN_LEFT must be resolved before its $MAIN_TOP.
    ''' </summary>
    Private CurrentIcon As Integer = 1

    ''' <summary>
    ''' Flags must be parsed before any template is loaded, because every substitution reads the
    ''' size and page count set there.
    ''' </summary>
    Public Overrides Function GenConfig(ByVal Flags As String, ByVal Width As Integer, ByVal Height As Integer) As String

        'Default flag has no screens.  With Device, Events, Weather, Thermostat, and Music flag support.

        ConfigureFlags(Flags, Width, Height)

        'Generate header
        Dim Config As String = Util.GenHeader()
        'Append Text to Config
        Config &= GenConfigData()
        ' The main page's icon positions depend on NumPages, which counts every flagged screen.
        Config &= GenMainScreen()

        If HasDeviceScreen Then
            Config &= GenDeviceScreen()
        End If

        If HasEventsScreen Then
            Config &= GenEventsScreen()
        End If

        If HasMusicScreen Then
            Config &= GenMusicScreen()
        End If


        Config &= Util.GenFooter()

        Return Config


    End Function

    Private Function GenConfigData() As String

        Return Util.LoadXMLFromFile("ConfigHead.xml", Me)

    End Function

    ''' <summary>
    ''' Only the upper bounds are checked, so zero or negative sizes are accepted. Flags are matched
    ''' case-sensitively anywhere in the string: "dd" adds one page and "D" adds none.
    ''' </summary>
    Private Sub ConfigureFlags(ByVal Flags As String, ByVal Width As Integer, ByVal Height As Integer)

        'Check for invalid height and width values.
        If Width > MaxWidth Or Height > MaxHeight Then

            Throw New ArgumentOutOfRangeException("Height/Width", "The height or width is too large. The limit for this configuation is " & MaxWidth & "x" & MaxHeight & ".")

        End If

        ScreenHeight = Height
        ScreenWidth = Width
        'Add one for the main page which is built in.
        NumPages = 1

        'Check For Device Screen flag
        If Flags.Contains("d") Then
            HasDeviceScreen = True
            NumPages += 1
        End If

        'Check for Events Screen flag
        If Flags.Contains("e") Then
            HasEventsScreen = True
            NumPages += 1
        End If

        'Check For Weather Screen flag
        If Flags.Contains("w") Then
            HasWeatherScreen = True
            NumPages += 1
        End If

        'Check for Thermostat Screen flag
        If Flags.Contains("t") Then
            HasThermostatScreen = True
            NumPages += 1
        End If

        'Check for Music Screen flag
        If Flags.Contains("m") Then
            HasMusicScreen = True
            NumPages += 1
        End If

    End Sub

    Private Function GenDefaultScreen() As String


    End Function

    Private Function GenMainScreen() As String

        Return Util.LoadXMLFromFile("Main.xml", Me)


    End Function

    Private Function GenDeviceScreen() As String

        Return Util.LoadXMLFromFile("Device.xml", Me)

    End Function

    Private Function GenEventsScreen() As String

        Return Util.LoadXMLFromFile("Events.xml", Me)

    End Function

    Private Function GenMusicScreen() As String

        Return Util.LoadXMLFromFile("Music.xml", Me)

    End Function


    Public Overrides Function HandleVar(ByVal VarName As String) As String

        'Get rid of leading and trailing whitespace on given variable name.
        VarName = VarName.Trim()

        Select Case VarName

            Case "$WIDTH"
                ' Integer values come back from this function as text.
                Return ScreenWidth

            Case "$HEIGHT"
                Return ScreenHeight

            Case "$HEIGHT_LESS_60"

                ' Example: a height of 480 gives 420.
                Return ScreenHeight - 60


            Case "$MAIN_LEFT"

                Return GetMainPageIconLeft()


            Case "$MAIN_TOP"

                Return GetMainPageIconTop()

            ' An unknown name aborts the whole template load.
            Case Else

                'Throw an exception for any variable names not defined.
                Throw New ArgumentException("There is no substitution available for the variable provided.")

        End Select

    End Function

    ''' <summary>
    ''' Odd icons sit 122 px left of centre and even icons start at centre. A lone odd last icon is
    ''' shifted by half that pitch so it is centred. At width 640 that gives 198, 320 and 259. An
    ''' odd width gives a fractional value such as "259.5".
    ''' </summary>
    Private Function GetMainPageIconLeft() As String

        Dim Left As String

        'If this is the last page and it's an odd number
        If CurrentIcon = NumPages - 1 And CurrentIcon Mod 2 Then

            Left = ScreenWidth / 2 - 61

            'If this isn't a left column page then it must be a right column.  Stick it in right column then.
        ElseIf CurrentIcon Mod 2 Then

            Left = ScreenWidth / 2 - 122

        Else

            'This should be the left column
            Left = ScreenWidth / 2 + 0

        End If

        Return Left

    End Function
    ''' <summary>
    ''' Two icons per row, with rows 122 px apart below a 40 px offset: icons 1 and 2 get 162, icons
    ''' 3 and 4 get 284.
    ''' </summary>
    Private Function GetMainPageIconTop() As String

        Dim Top As String = ((Math.Ceiling(CurrentIcon / 2)) * 122) + 40
        CurrentIcon += 1
        Return Top

    End Function

End Class
