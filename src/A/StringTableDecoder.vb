' Stand-in for the decoder of the hidden string table that StringTable's shared constructor
' reads. The table stays hidden: this decodes nothing and returns an empty array, so
' StringTable.GetString fails on every offset.
Imports System.IO

Namespace A
Friend Class StringTableDecoder
    Friend Shared Function Decode(key As Long, stream As Stream) As Byte()
        Return New Byte() {}
    End Function
End Class
End Namespace
