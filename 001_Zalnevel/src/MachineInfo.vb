''' <summary>
''' Returns a machine ID stored under the "CID" value through Registry. If that value is empty, it
''' creates an ID, writes it and reads it back. If it is still empty, it returns a freshly created,
''' unstored ID.
''' </summary>
Public Class MachineInfo


    Public Function CheckMachineID() As String

        Dim md As New Registry
        Const KTRegistryName As String = "CID"
        Dim strMID As String = md.ReadSubKeyValue(KTRegistryName)

        If String.IsNullOrEmpty(strMID) Then
            md.WriteSubKeyValue(KTRegistryName, md.CreateMachineId())
            strMID = md.ReadSubKeyValue(KTRegistryName)
        End If

        If String.IsNullOrEmpty(strMID) Then
            strMID = md.CreateMachineId()
        End If

        CheckMachineID = strMID

    End Function

End Class
