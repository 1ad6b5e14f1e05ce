''' <summary>
''' Stand-in for the decoder of the strings that the code hides. It decodes nothing and holds no
''' hidden text: each number gives the stable name "s" followed by its digits without the sign.
''' </summary>
Friend Module StringDecoder
    Friend Function cb(number As Integer) As String
        Return "s" & number.ToString().TrimStart("-"c)
    End Function
End Module
