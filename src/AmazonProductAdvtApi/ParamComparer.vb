Imports System.Collections.Generic

Namespace AmazonProductAdvtApi
''' <summary>
'''   This comparator orders parameters by ordinal comparison, as needed for
'''   proper canonicalization before calculating the HMAC signature.
''' </summary>
Friend Class ParamComparer
    Implements IComparer(Of String)
    ''' <summary>
    '''   Compare method.
    ''' </summary>
    ''' <param name = "p1">Object 1</param>
    ''' <param name = "p2">Object 2</param>
    Public Function Compare(p1 As String, p2 As String) As Integer Implements IComparer(Of String).Compare
        ' Ordinal compares UTF-16 code units, ignoring culture, so the order is the same on every
        ' machine.
        Return [String].CompareOrdinal(p1, p2)
    End Function
End Class
End Namespace
