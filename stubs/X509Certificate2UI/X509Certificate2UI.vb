' Plain stand-in for the Windows certificate picker, which Mono leaves unimplemented: it picks the
' first certificate it is given, and answers an empty collection when there is none, as a
' cancelled dialog does.
Namespace System.Security.Cryptography.X509Certificates

    Public Enum X509SelectionFlag
        SingleSelection
        MultiSelection
    End Enum

    Public NotInheritable Class X509Certificate2UI

        Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String,
                                                    ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
            Dim chosen As New X509Certificate2Collection()
            If certificates.Count > 0 Then chosen.Add(certificates(0))
            Return chosen
        End Function
    End Class

End Namespace
