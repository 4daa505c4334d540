Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Contains regex functions. 
''' </summary>
Public Class RegexUtils

    ''' <summary>
    ''' Set by DomainMapper during a call, so one instance must not validate on two threads at once.
    ''' </summary>
    Dim invalid As Boolean = False
    ''' <summary>
    ''' Regular expression method to validate emails
    ''' </summary>
    ''' <param name="strIn">A string containing a suspect email address.</param>
    ''' <returns>A boolean value indicating the validity of the email</returns>
    Public Function IsValidEmail(ByVal strIn As String) As Boolean
        ' Cleared on each call so a previous failure does not carry over.
        invalid = False
        If String.IsNullOrEmpty(strIn) Then
            Return False
        End If


        ' Use IdnMapping class to convert Unicode domain names. 
        Try
            ' Splits at the first "@", and everything after it is mapped to ASCII. A timeout
            ' counts as invalid.
            strIn = Regex.Replace(strIn, "(@)(.+)$", AddressOf Me.DomainMapper,
                                  RegexOptions.None, TimeSpan.FromMilliseconds(200))
        Catch e As RegexMatchTimeoutException

            ' The match timed out.
            Return False
        End Try

        If invalid Then
            Return False
        End If
        ' Return true if strIn is in valid e-mail format. 
        Try
            ' Accepts a quoted or unquoted local part, and a bracketed dotted address or labels
            ' ending in a 2–24 character top-level part. Octets are not range-checked.
            Return Regex.IsMatch(strIn,
                   "^(?(" & Chr(34) & ")(" & Chr(34) & ".+?(?<!\\)" & Chr(34) & "@)|(([0-9a-z]((\.(?!\.))|[-!#\$%&'\*\+/=\?\^`\{\}\|~\w])*)(?<=[0-9a-z])@))" &
                   "(?(\[)(\[(\d{1,3}\.){3}\d{1,3}\])|(([0-9a-z][-\w]*[0-9a-z]*\.)+[a-z0-9][\-a-z0-9]{0,22}[a-z0-9]))$",
                   RegexOptions.IgnoreCase, TimeSpan.FromMilliseconds(250))
        Catch e As RegexMatchTimeoutException
            ' The match timed out.
            Return False
        End Try

    End Function

    Private Function DomainMapper(ByVal match As Match) As String
        ' IdnMapping class with default property values.
        Dim idn As New IdnMapping

        Dim domainName As String = match.Groups(2).Value
        Try
            domainName = idn.GetAscii(domainName)
        Catch e As ArgumentException
            ' The original domain is still returned, and the flag makes IsValidEmail reject it.
            invalid = True
        End Try
        Return match.Groups(1).Value & domainName
    End Function

End Class
