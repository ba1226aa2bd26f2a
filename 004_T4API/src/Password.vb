Imports System.Xml

''' <summary>
''' The password rules a user's login response sets: a password is never blank; with complexity on
''' it has at least 8 characters, does not contain the user name and mixes at least three of upper
''' case letters, lower case letters, digits and other characters. Expiry and history only add to
''' the description, since the server keeps both.
''' </summary>
Public Class Password

    Private Const MinimumLength As Integer = 8

    Private Sub New()
    End Sub

    ''' <summary>
    ''' "" when the new password keeps the rules, otherwise the rule it breaks.
    ''' </summary>
    Public Shared Function CheckComplexity(ByVal psNewPassword As String, ByVal psUsername As String, ByVal pbComplexity As Boolean) As String
        If String.IsNullOrEmpty(psNewPassword) OrElse psNewPassword.Trim = "" Then
            Return "The password can not be blank."
        End If
        If Not pbComplexity Then Return ""

        If psNewPassword.Length < MinimumLength Then
            Return String.Format("The password must be at least {0} characters long.", MinimumLength)
        End If
        If Not String.IsNullOrEmpty(psUsername) AndAlso psNewPassword.IndexOf(psUsername, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "The password can not contain the user name."
        End If

        Dim lbUpper, lbLower, lbDigit, lbOther As Boolean
        For Each lcChar As Char In psNewPassword
            If Char.IsUpper(lcChar) Then
                lbUpper = True
            ElseIf Char.IsLower(lcChar) Then
                lbLower = True
            ElseIf Char.IsDigit(lcChar) Then
                lbDigit = True
            Else
                lbOther = True
            End If
        Next
        If If(lbUpper, 1, 0) + If(lbLower, 1, 0) + If(lbDigit, 1, 0) + If(lbOther, 1, 0) < 3 Then
            Return "The password must contain at least three of: upper case letters, lower case letters, digits and other characters."
        End If

        Return ""
    End Function

    ''' <summary>
    ''' The rules as &lt;PasswordComplexity&gt;&lt;Rule&gt;text&lt;/Rule&gt;...&lt;/PasswordComplexity&gt;.
    ''' </summary>
    Public Shared Function ComplexityDescription(ByVal pbComplexity As Boolean, ByVal piExpireDays As Integer, ByVal piHistoryDays As Integer) As XmlDocument
        Dim loDoc As New XmlDocument
        Dim loRoot As XmlElement = loDoc.CreateElement("PasswordComplexity")
        loDoc.AppendChild(loRoot)
        If pbComplexity Then
            AddRule(loRoot, String.Format("At least {0} characters long.", MinimumLength))
            AddRule(loRoot, "Does not contain the user name.")
            AddRule(loRoot, "Contains at least three of: upper case letters, lower case letters, digits and other characters.")
        End If
        If piExpireDays > 0 Then
            AddRule(loRoot, String.Format("Expires after {0} days.", piExpireDays))
        End If
        If piHistoryDays > 0 Then
            AddRule(loRoot, String.Format("Can not be a password used in the last {0} days.", piHistoryDays))
        End If
        Return loDoc
    End Function

    Private Shared Sub AddRule(ByVal poRoot As XmlElement, ByVal psText As String)
        poRoot.AppendChild(poRoot.OwnerDocument.CreateElement("Rule")).InnerText = psText
    End Sub

    ''' <summary>
    ''' The rules one per line, or "" when there are none.
    ''' </summary>
    Public Shared Function ComplexityDescriptionDisplay(ByVal pbComplexity As Boolean, ByVal piExpireDays As Integer, ByVal piHistoryDays As Integer) As String
        Dim loText As New StringBuilder
        For Each loRule As XmlNode In ComplexityDescription(pbComplexity, piExpireDays, piHistoryDays).DocumentElement.ChildNodes
            If loText.Length = 0 Then loText.AppendLine("Passwords must follow these rules:")
            loText.AppendLine("- " & loRule.InnerText)
        Next
        Return loText.ToString
    End Function

End Class
