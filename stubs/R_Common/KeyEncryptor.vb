' Stand-in for the maker's KeyEncryptor library: its own stand-in values, sealed as R_Utility.Decrypt opens.
Namespace Global.KeyEncryptor
    Public Class KeyEncryptorClass
        Public Shared _Uyah As String = "HjVbLfTXSPqJKgs8nGtIRdQPXH2V2eh5eziJSucxfyfhaieeH6muANQGjpKDWvL2"

        Public Shared Function GetKeyEncryptor() As String
            Return "zKV1YOaneugZBs+bfRas819x0BopefzaEvNpLAZSEdv2sjgrsZ6rFrQNBVlmn8pJ"
        End Function
    End Class
End Namespace
