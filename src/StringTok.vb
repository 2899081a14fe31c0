''' <summary>
''' Splits a string on one delimiter character and hands out the pieces by position or in order
''' through a cursor. For null or empty input the constructor leaves no tokens, so the count is zero
''' and NextToken returns Nothing. SetData replaces the text, splits it again and rewinds the
''' cursor.
''' </summary>
Public Class StringTok
    Private str As String
    Private delim As Char
    Private tokens() As String
    Private index As Integer = 0

    Public Sub New(ByVal strData As String, ByVal delimC As Char)
        delim = delimC
        str = strData
        ' Reset the string tokenizer.
        Reset()
        If strData IsNot Nothing AndAlso strData.Length > 0 Then
            ' Parse string.
            Tokenize()
        Else
            tokens = Nothing
        End If
    End Sub

    Public Sub Tokenize()
        ' Empty pieces are kept: "a,,b" split on ',' gives three tokens, with an empty one in the
        ' middle.
        tokens = str.Split(delim)
    End Sub

    Public Function TokenCount() As Integer
        If tokens IsNot Nothing Then
            Return tokens.Length
        Else
            Return 0
        End If
    End Function

    Public Function HasMoreTokens() As Boolean
        If TokenCount() > 0 Then
            Return index < tokens.Length
        End If
        Return False
    End Function

    Public Sub Reset()
        index = 0
    End Sub

    Public Function GetToken(ByVal tkIndex As Integer) As String
        Return tokens(tkIndex)
    End Function

    Public Function NextToken() As Object
        If HasMoreTokens() Then
            Dim data As String = tokens(index)
            index += 1
            Return data
        End If
        Return Nothing
    End Function

    Public Sub SetData(ByVal strData As String)
        Reset()
        str = strData
        Tokenize()
    End Sub
End Class
