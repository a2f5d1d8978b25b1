' Stand-in for the maker's R_Common library. Decrypt opens Base64 text holding a 16-byte IV and then
' AES-CBC (PKCS7) cipher text, under the SHA-256 hash of the UTF-8 key.
Imports System.Security.Cryptography
Imports System.Text

Public Class R_Utility
    ' One T per row: each column into the property of the same name (case ignored).
    Public Shared Function R_ConvertTo(Of T)(poTable As DataTable) As List(Of T)
        Dim loResult As New List(Of T)
        For Each loRow As DataRow In poTable.Rows
            Dim loObject As T = Activator.CreateInstance(Of T)()
            For Each loColumn As DataColumn In poTable.Columns
                Dim loProp = GetType(T).GetProperties().FirstOrDefault(Function(x) x.Name.Equals(loColumn.ColumnName, StringComparison.InvariantCultureIgnoreCase))
                If loProp Is Nothing OrElse loRow.IsNull(loColumn) Then Continue For
                Dim loType As Type = If(Nullable.GetUnderlyingType(loProp.PropertyType), loProp.PropertyType)
                loProp.SetValue(loObject, Convert.ChangeType(loRow(loColumn), loType), Nothing)
            Next
            loResult.Add(loObject)
        Next
        Return loResult
    End Function

    Public Shared Function Decrypt(pcText As String, pcKey As String) As String
        Dim laData As Byte() = Convert.FromBase64String(pcText)
        Using loAes = Aes.Create(), loSha = SHA256.Create()
            loAes.Key = loSha.ComputeHash(Encoding.UTF8.GetBytes(pcKey))
            loAes.IV = laData.Take(16).ToArray()
            Using loDecryptor = loAes.CreateDecryptor()
                Return Encoding.UTF8.GetString(loDecryptor.TransformFinalBlock(laData, 16, laData.Length - 16))
            End Using
        End Using
    End Function
End Class
