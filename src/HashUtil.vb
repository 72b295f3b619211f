''' <summary>
''' Computes the 32-bit FNV-1a hash over a string's UTF-16 code units, masking each product to 32
''' bits; Nothing yields the offset basis.
''' </summary>
Friend NotInheritable Class HashUtil
    Friend Shared Function ComputeHash(ByVal s As String) As UInt32
        Const FnvPrime As UInt32 = 16777619
        Const FnvOffsetBasis As UInt32 = 2166136261

        Dim hash As UInt32 = FnvOffsetBasis

        If s IsNot Nothing Then
            For i As Integer = 0 To s.Length - 1
                hash = CUInt(((CULng(AscW(s(i))) Xor hash) * FnvPrime) And &HFFFFFFFFUL)
            Next
        End If

        Return hash
    End Function
End Class
