''' <summary>
''' The host's folder, the plug-in's config page forms and the posted form data, and the rights the
''' host keeps for its users.
''' </summary>
Module HTMLPublic
    Public gEXEPath As String = ""

    ''' <summary>
    ''' Sets gEXEPath to the host's application folder.
    ''' </summary>
    Public Sub GetEXEPath()
        gEXEPath = hs.GetAppPath
    End Sub

    ''' <summary>
    ''' Splits posted form data "name=value&amp;name=value" into lPairs decoded pairs.
    ''' </summary>
    Public Sub GetFormData(ByVal data As String, ByRef lPairs As Integer, ByRef tPair() As Pair)
        Dim fields() As String = Split(data, "&")
        ReDim tPair(UBound(fields))
        lPairs = 0
        For Each field As String In fields
            If field = "" Then Continue For
            Dim nv() As String = Split(field, "=", 2)
            tPair(lPairs).Name = System.Web.HttpUtility.UrlDecode(nv(0))
            tPair(lPairs).Value = IIf(UBound(nv) > 0, System.Web.HttpUtility.UrlDecode(nv(UBound(nv))), "")
            lPairs += 1
        Next
    End Sub

    ''' <summary>
    ''' The rights the host keeps for the user; the host answers User_Invalid (-1) for an unknown one.
    ''' </summary>
    Public Function GetUserRight(ByVal user As String) As UserRight
        Return CType(hs.GetUserRights(user), UserRight)
    End Function

    ''' <summary>
    ''' A form that posts back to the page that shows it, so the host hands the data to PagePut.
    ''' </summary>
    Public Function HTML_StartForm() As String
        Return "<form method=""post"">" & vbCrLf
    End Function

    Public Function FormCheckBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal checked As Boolean) As String
        Return "<label><input type=""checkbox"" name=""" & name & """ value=""" & System.Web.HttpUtility.HtmlAttributeEncode(value) & """" & IIf(checked, " checked", "") & "> " & System.Web.HttpUtility.HtmlEncode(label) & "</label>"
    End Function

    Public Function FormTextBox(ByVal label As String, ByVal name As String, ByVal value As String, ByVal size As Integer) As String
        Return System.Web.HttpUtility.HtmlEncode(label) & " <input type=""text"" name=""" & name & """ value=""" & System.Web.HttpUtility.HtmlAttributeEncode(value) & """ size=""" & size & """>"
    End Function

    Public Function FormButton(ByVal name As String, ByVal value As String) As String
        Return "<input type=""submit"" name=""" & name & """ value=""" & System.Web.HttpUtility.HtmlAttributeEncode(value) & """>"
    End Function

    Public Function AddHidden(ByVal name As String, ByVal value As String) As String
        Return "<input type=""hidden"" name=""" & name & """ value=""" & System.Web.HttpUtility.HtmlAttributeEncode(value) & """>"
    End Function
End Module
