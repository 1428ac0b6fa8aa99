''' <summary>
''' Holds a caption and two integers as public fields, nothing else.
''' </summary>
Public Class LabelPair
    Public Caption As String
    Public Priority As Integer
    Public Weight As Integer
End Class
