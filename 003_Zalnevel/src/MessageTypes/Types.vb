' Lists backup files with their sizes, owner and validity. Entries sort oldest first by BackupDate
' through CompareTo, and BackupListSortDesc swaps the arguments to sort newest first.
Namespace MessageTypes
	<Serializable()> Public Structure BackupList
		Implements IComparable(Of BackupList)

		Public BackupFileName As String
		Public ZalnevelUserId As Integer
		Public BackupDate As DateTime
		Public BackupSizeCompressed As Long
		Public BackupSizeUncompressed As Long
		Public BackupInstallKey As String
		Public BackupInvalid As Boolean

		Public Function CompareTo(ByVal other As BackupList) As Integer Implements IComparable(Of BackupList).CompareTo
			Return BackupDate.CompareTo(other.BackupDate)
		End Function
	End Structure

	Public Class BackupListSortDesc
		Implements IComparer(Of BackupList)

		Public Function Compare(ByVal x As BackupList, ByVal y As BackupList) As Integer Implements IComparer(Of BackupList).Compare
			' Calling y.CompareTo(x) reverses the order. Entries with equal dates still compare as
			' 0.
			Return y.CompareTo(x)
		End Function

	End Class
End Namespace
