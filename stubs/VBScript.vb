' Stand-in for the VBScript regular expression object (the COM server VBScript.RegExp that the
' add-in reaches through CreateObject): it is not served here. System.Text.RegularExpressions does
' the matching, in its ECMAScript flavour, which is the syntax VBScript's engine follows. Only the
' members the add-in calls.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace VBScript

    <ProgId("VBScript.RegExp")>
    Public Class RegExp
        Public Property Pattern As String = ""
        ''' <summary>True replaces every match, False only the first.</summary>
        Public Property [Global] As Boolean
        Public Property IgnoreCase As Boolean
        ''' <summary>True lets ^ and $ match at line breaks.</summary>
        Public Property MultiLine As Boolean

        ''' <summary>The string with the match(es) replaced; $1, $&amp; and the like work in the replacement.</summary>
        Public Function Replace(sourceString As String, replaceVar As Object) As String
            Dim options As RegexOptions = RegexOptions.ECMAScript
            If IgnoreCase Then options = options Or RegexOptions.IgnoreCase
            If MultiLine Then options = options Or RegexOptions.Multiline
            Dim re As New Regex(Pattern, options)
            Return re.Replace(If(sourceString, ""), CStr(replaceVar), If([Global], -1, 1))
        End Function
    End Class
End Namespace
