' Read-only metadata base for device entries. Derived classes in the same assembly fill the Friend
' fields directly, and each property simply returns one of them.
Namespace WinCE
	Public MustInherit Class FileSystemInfo

#Region "Internal Fields"
		Friend _attributes As IO.FileAttributes
		Friend _creationTime As Date
		''' <summary>
		''' These defaults, with Date's default value for the time fields, remain whenever a derived
		''' constructor returns before populating.
		''' </summary>
		Friend _exists As Boolean = False
		Friend _extension As String = ""
		Friend _fullName As String = ""
		Friend _lastAccessTime As Date
		Friend _lastWriteTime As Date
		Friend _name As String = ""

#End Region

#Region "Public Properties"

		Public ReadOnly Property Attributes As IO.FileAttributes
			Get
				Return _attributes
			End Get
		End Property
		Public ReadOnly Property CreationTime As Date
			Get
				Return _creationTime
			End Get
		End Property
		Public ReadOnly Property Exists As Boolean
			Get
				Return _exists
			End Get
		End Property
		Public ReadOnly Property Extension As String
			Get
				Return _extension
			End Get
		End Property
		Public ReadOnly Property FullName As String
			Get
				Return _fullName
			End Get
		End Property
		Public ReadOnly Property LastAccessTime As Date
			Get
				Return _lastAccessTime
			End Get
		End Property
		Public ReadOnly Property LastWriteTime As Date
			Get
				Return _lastWriteTime
			End Get
		End Property
		Public ReadOnly Property Name As String
			Get
				Return _name
			End Get
		End Property


#End Region

#Region "Public Methods"
		''' <summary>
		''' Returns Name, so an unpopulated entry prints as an empty string.
		''' </summary>
		Public Overrides Function ToString() As String
			Return Name
		End Function
#End Region

	End Class
End Namespace
