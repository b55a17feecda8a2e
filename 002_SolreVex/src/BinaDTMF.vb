''' <summary>
''' Holds one caller ID received by tone: its position, the number and when it arrived.
''' </summary>
Public Class BinaDtmf

    Public Sub New(ByVal PosicaoBina As Integer, ByVal NumeroBina As String, ByVal DataBina As DateTime)
        Posicao = PosicaoBina
        ' CInt throws on empty or non-numeric text and on values above Integer.MaxValue.
        ' Leading zeros are lost: "0123" is stored as 123.
        Numero = CInt(NumeroBina)
        Data = DataBina
    End Sub


    Private _Posicao As Integer

    Public Property Posicao() As Integer
        Get
            Return _Posicao
        End Get
        Set(ByVal value As Integer)
            _Posicao = value
        End Set
    End Property

    Private _Numero As Integer

    Public Property Numero() As Integer
        Get
            Return _Numero
        End Get
        Set(ByVal value As Integer)
            _Numero = value
        End Set
    End Property

    Private _Data As DateTime

    Public Property Data() As DateTime
        Get
            Return _Data
        End Get
        Set(ByVal value As DateTime)
            _Data = value
        End Set
    End Property

End Class
