' Holds what the device reports about one file system item. Attributes is fixed by the
' constructor, while size and the three times have Friend setters and are filled in after
' construction by code in the same assembly; times never set stay DateTime.MinValue. DirectoryInfo
' treats an Attributes of -1 as no item, casts other values to System.IO.FileAttributes and copies
' the times.
Namespace WinCE.MSP
    Friend NotInheritable Class ItemAttributesResponse
        Implements IResponse

        Public Property Attributes As Integer
            Get
                Return m_Attributes
            End Get
            Private Set(ByVal value As Integer)
                m_Attributes = value
            End Set
        End Property
        Private m_Attributes As Integer

        Public Property Size As Int64
            Get
                Return m_Size
            End Get
            Friend Set(ByVal value As Int64)
                m_Size = value
            End Set
        End Property
        Private m_Size As Int64

        Public Property CreationTime As DateTime
            Get
                Return m_CreationTime
            End Get
            Friend Set(ByVal value As DateTime)
                m_CreationTime = value
            End Set
        End Property
        Private m_CreationTime As DateTime

        Public Property LastAccessTime As DateTime
            Get
                Return m_LastAccessTime
            End Get
            Friend Set(ByVal value As DateTime)
                m_LastAccessTime = value
            End Set
        End Property
        Private m_LastAccessTime As DateTime

        Public Property LastWriteTime As DateTime
            Get
                Return m_LastWriteTime
            End Get
            Friend Set(ByVal value As DateTime)
                m_LastWriteTime = value
            End Set
        End Property
        Private m_LastWriteTime As DateTime


        Friend Sub New(ByVal attributes__1 As Integer)
            Me.Attributes = attributes__1
        End Sub


    End Class


End Namespace
