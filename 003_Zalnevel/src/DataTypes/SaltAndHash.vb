Namespace DataTypes
'''<summary>
'''   Used to store a password's salt and hash.
'''</summary>
Public Class SaltAndHash

    Public Property SaltBytes As Byte()
    Public Property HashBytes As Byte()

    ''' <summary>
    ''' The arrays are kept by reference, so later changes by the caller show through.
    ''' </summary>
    Public Sub New(salt As Byte(), hash As Byte())
        SaltBytes = salt
        HashBytes = hash
    End Sub

End Class
End Namespace
