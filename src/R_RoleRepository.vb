''' <summary>
''' Maps trimmed, lowercased action names such as 'orders.post' or 'orders.*' to lists of lowercased
''' roles. AddAction creates or extends an entry without repeating a role, and GetRolesByAction
''' returns an empty list for unknown names. Actions exposes the live dictionary that
''' CheckAuthorization reads.
''' </summary>
Public Class R_RoleRepository
    Private _Actions As New Dictionary(Of String, List(Of String))

    Public Function GetRolesByAction(pcFullActionName As String) As List(Of String)
        pcFullActionName = pcFullActionName.Trim.ToLower

        If Actions.ContainsKey(pcFullActionName) = False Then
            Return New List(Of String)
        End If
        Return Actions.Item(pcFullActionName)
    End Function

    Public ReadOnly Property Actions As Dictionary(Of String, List(Of String))
        Get
            Return _Actions
        End Get
    End Property

    ''' <summary>
    ''' AddAction(' Orders.Post ', 'Admin', 'admin') stores 'orders.post' with ['admin']. With no
    ''' roles nothing is added, leaving the action unrestricted.
    ''' </summary>
    Public Sub AddAction(pcFullActionName As String, ParamArray pcRoles() As String)
        pcFullActionName = pcFullActionName.Trim.ToLower

        Dim loRoles As List(Of String)

        For Each lcRole As String In pcRoles
            lcRole = lcRole.Trim.ToLower

            If _Actions.ContainsKey(pcFullActionName) = False Then
                loRoles = New List(Of String)
                loRoles.Add(lcRole)
                _Actions.Add(pcFullActionName, loRoles)
            Else
                loRoles = _Actions.Item(pcFullActionName)

                If loRoles.Contains(lcRole) = False Then
                    loRoles.Add(lcRole)
                End If
            End If

        Next

    End Sub
End Class
