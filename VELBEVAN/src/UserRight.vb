''' <summary>
''' Rights as bit values; each Local combination adds User_Local (4) to a base right.
''' </summary>
Public Enum UserRight As Integer
    User_Guest = 1
    User_Admin = 2
    User_Local = 4
    User_Normal = 8
    User_Guest_Local = 5
    User_Admin_Local = 6
    User_Normal_Local = 12
    User_Invalid = -1
End Enum
