''' <summary>
''' Abstract base holding size limits of 1280 wide by 1024 high; subclasses must resolve variables
''' and generate configuration text.
''' </summary>
Public MustInherit Class ConfigGenerator
    Public Const MaxHeight As Int32 = 1024
    Public Const MaxWidth As Int32 = 1280


    Public MustOverride Function HandleVar(VarName As String) As String
    Public MustOverride Function GenConfig(Flags As String, Width As Integer, Height As Integer) As String

End Class
