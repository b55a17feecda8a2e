Imports System.Net.Sockets
Imports Lansaro_Componentes.Excessoes

Public Class UDPEscutaTempoReal

    ''' <summary>
    ''' Only the first qtde bytes are sent. A new UdpClient is made and closed on every call. Errors
    ''' are logged and not rethrown, so sending never stops the caller.
    ''' </summary>
    Public Sub EnvieBufferPCM(IP As String, Porta As Integer, Buffer() As Byte, qtde As Integer)
        Try
            Using udp As New UdpClient(IP, Porta)
                udp.Send(Buffer, qtde)
            End Using
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        End Try
    End Sub

End Class
