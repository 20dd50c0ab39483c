Imports System.Text

Namespace ExpressionEvaluator

    ''' <summary>
    ''' The functions every expression can call by name, before those of Evaluator.ExtraFunctions.
    ''' </summary>
    Public Class EvalFunctions

        ''' <summary>
        ''' Joins the words and starts each with a capital: "first name" gives "FirstName".
        ''' </summary>
        Public Function CamelCase(ByVal value As String) As String
            Dim sb As New StringBuilder()
            For Each word As String In value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                sb.Append(Char.ToUpper(word(0))).Append(word.Substring(1))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Splits a camel-case name into words: "FirstName" gives "First Name" and "OrderID"
        ''' gives "Order ID". A capital starts a word after a small letter or a digit, and so does
        ''' the last capital of a run when a small letter follows it ("HTMLPage" gives "HTML Page").
        ''' </summary>
        Public Function UnCamelCase(ByVal value As String) As String
            Dim sb As New StringBuilder()
            For i As Integer = 0 To value.Length - 1
                Dim c As Char = value(i)
                If i > 0 AndAlso Char.IsUpper(c) AndAlso value(i - 1) <> " "c Then
                    Dim prev As Char = value(i - 1)
                    If Char.IsLower(prev) OrElse Char.IsDigit(prev) OrElse _
                       (Char.IsUpper(prev) AndAlso i + 1 < value.Length AndAlso Char.IsLower(value(i + 1))) Then
                        sb.Append(" "c)
                    End If
                End If
                sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The MD5 hash of the string's UTF-16 bytes.
        ''' </summary>
        Public Function MD5(ByVal value As String) As Byte()
            Using algo As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                Return algo.ComputeHash(Encoding.Unicode.GetBytes(value))
            End Using
        End Function

        Public Function Base64Encode(ByVal value As Byte()) As String
            Return System.Convert.ToBase64String(value)
        End Function

    End Class

End Namespace
