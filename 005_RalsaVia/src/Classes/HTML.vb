' Pulls values out of raw HTML or script text with case-insensitive regular expressions, using
' only the first match. Each Get function has an Index twin that reports where the extracted value
' starts in the input. On no match the Get functions return an empty string and the Index
' functions return -1. Because "." stops at line breaks, a value that spans lines is not found.
Imports System.Windows.Forms
Imports System.Web
Imports System.Xml.Serialization
Imports System.Text.RegularExpressions

Namespace Classes
Public Class HTML

    Public Shared Function GetTitle(ByVal html As String) As String
        Dim re As New Regex("<title>.*?</title>", RegexOptions.IgnoreCase)
        Dim m As Match = re.Match(html)
        If m.Success = True Then
            ' The closing tag is one character longer than the opening tag, hence 2 * 7 + 1. For
            ' "<title>Hi</title>" (17 chars) this takes 2 chars from index 7, giving "Hi".
            Return m.Value.Substring("<title>".Length, m.Value.Length - (2 * "<title>".Length + 1))
        Else
            Return ""
        End If

    End Function

    Public Shared Function GetTitleIndex(ByVal html As String) As Integer
        Dim re As New Regex("<title>.*?</title>", RegexOptions.IgnoreCase)
        Dim m As Match = re.Match(html)
        If m.Success = True Then
            Return m.Index + "<title>".Length
        Else
            Return -1
        End If

    End Function

    Public Shared Function GetElement(ByVal html As String, ByVal Name As String) As String
        ' Only a bare tag with no attributes matches, so "<p class='a'>" is missed when Name is
        ' "p".
        Dim re As New Regex("<" & Name & ">.*?</" & Name & ">", RegexOptions.IgnoreCase)
        Dim m As Match = re.Match(html)
        If m.Success = True Then
            Return m.Value.Substring(("<" & Name & ">").Length, m.Value.Length - (2 * ("<" & Name & ">").Length + 1))
        Else
            Return ""
        End If
    End Function

    Public Shared Function GetJavascriptVariable(ByVal Variable As String, ByVal html As String) As String
        ' The lookbehind rejects a match preceded by a letter, digit, underscore or $, so "v" is
        ' not found inside "av=1;". No spaces may sit around "=", and the value ends at the first
        ' ";".
        Dim re As New Regex("(?<![\w$])" & Regex.Escape(Variable) & "=.*?;", RegexOptions.IgnoreCase)
        Dim m As Match = re.Match(html)
        If m.Success = True Then
            ' For "v=5;" the match is 4 chars: skip "v=" and drop the ";", leaving "5". Quotes
            ' stay in the result, and doubled backslashes collapse to single ones.
            Return m.Value.Substring((Variable & "=").Length, m.Value.Length - ((Variable & "=").Length + 1)).Replace("\\", "\")
        Else
            Return ""
        End If

    End Function

    Public Shared Function GetJavascriptVariableIndex(ByVal Variable As String, ByVal html As String) As Integer
        Dim re As New Regex("(?<![\w$])" & Regex.Escape(Variable) & "=.*?;", RegexOptions.IgnoreCase)
        Dim m As Match = re.Match(html)
        If m.Success = True Then
            Return m.Index + (Variable & "=").Length
        Else
            Return -1
        End If

    End Function

End Class
End Namespace
