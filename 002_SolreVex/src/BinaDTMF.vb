''' <summary>
''' Holds a Numero together with the Posicao and Data given to the constructor, which fills all
''' three at once. Every property is a plain backing-field accessor that stays settable afterwards
''' and checks nothing, so an empty or Nothing Numero is stored as passed.
''' </summary>
Public Class BinaDtmf

    Public Sub New(ByVal PosicaoBina As Integer, ByVal NumeroBina As String, ByVal DataBina As DateTime)
        Posicao = PosicaoBina
        ' Kept as text, so leading zeros and numbers of any length stay as received.
        Numero = NumeroBina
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

    Private _Numero As String

    Public Property Numero() As String
        Get
            Return _Numero
        End Get
        Set(ByVal value As String)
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
