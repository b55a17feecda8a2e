Imports System.Net.Sockets
Imports Lansaro_Componentes.Excessoes

Public Class UDPEscutaTempoReal

    ''' <summary>
    ''' Only the first qtde bytes are sent. A new UdpClient is made on every call. Errors are logged
    ''' and not rethrown, so sending never stops the caller.
    ''' </summary>
    Public Sub EnvieBufferPCM(IP As String, Porta As Integer, Buffer() As Byte, qtde As Integer)
        Try
            Dim udp As UdpClient = Nothing
            udp = New UdpClient(IP, Porta)
            udp.Send(Buffer, qtde)
        Catch ex As Exception
            LansaroGerenciadorDeExcessoes.RegistreExcessao(ex, "", "")
        End Try
    End Sub

End Class
