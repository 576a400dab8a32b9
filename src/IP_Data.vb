' Downloads the text body served at a web address, with a fixed default address when none is
' given. Each overload builds a new WebClient that decodes as Windows-1252 and returns the body
' as-is. The Get forms let network exceptions reach the caller. The Try forms catch any exception
' and return False instead.
Imports System.Net, System.Text

Module modWeb
    Public Class IP_Data
        Public Function GetIPAddress() As String
            Return GetIPAddress("http://bot.whatismyipaddress.com")
        End Function
        Public Function GetIPAddress(ByVal BotAddress As String) As String
            Dim sAddress As String = BotAddress
            Dim website = New WebClient() With {.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")}
            Dim source = website.DownloadString(sAddress)
            Return source
        End Function
        ''' <summary>
        ''' Delegates to the two-argument overload, which already catches every exception, so this
        ''' outer Try only guards the call itself.
        ''' </summary>
        Public Function TryGetIPAddress(ByRef IPAddress As String) As Boolean
            Try
                Return TryGetIPAddress("http://bot.whatismyipaddress.com", IPAddress)
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Function TryGetIPAddress(ByVal BotAddress As String, ByRef IPAddress As String) As Boolean
            Try
                Dim sAddress As String = BotAddress
                Dim website = New WebClient() With {.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")}
                Dim source = website.DownloadString(sAddress)
                ' The ByRef output is assigned only after a successful download; on failure the
                ' caller's variable keeps its previous value.
                IPAddress = source
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Module
