''' <summary>
''' Wraps VB's GetSetting, reports whether a debugger is attached, and turns a Base64 string back
''' into UTF-8 text.
''' </summary>
Public Class CLN__STD

    Public Function GetSettingReg(ByVal strApp As String, ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        Return GetSetting(strApp, strSection, strKey, strDefault)
    End Function

    Public Function IsDebugMode() As Boolean
        Return Debugger.IsAttached
    End Function

    Public Sub PwdDeCript(ByVal strIn As String, ByRef strOut As String)
        ' FromBase64String throws FormatException when strIn is not valid Base64.
        strOut = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(strIn))
    End Sub

End Class
