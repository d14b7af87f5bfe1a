' Base class for file and directory commands. Its constructor builds the payload as a type letter
' ('D' or 'F'), then tab-separated ASCII parameters and an optional data byte, and ends it with a
' zero byte. Subclasses check their inputs in ValidateParameters and may override OnResponseError
' to map device error codes to exceptions.
Namespace WinCE.MSP

Friend MustInherit Class FileSystemCommand
    Inherits Command

    Friend Enum FSCommandType
        [File] = 0
        Directory = 1
    End Enum

    Private m_p1, m_p2 As String
    Private m_type As FSCommandType

    Public Sub New(ByVal type As FSCommandType, ByVal parameter1 As String, ByVal parameter2 As String, Optional ByVal dataByte As Char? = Nothing)
        ' This overridable call runs from the base constructor, before the derived constructor
        ' body, so overrides must not depend on fields of the derived class.
        ValidateParameters(parameter1, parameter2)

        m_p1 = parameter1
        m_p2 = parameter2
        m_type = type

        Dim myPayload As New List(Of Byte)

        Select Case type
            Case FSCommandType.Directory
                myPayload.Add(CType(AscW("D"), Byte))
            Case FSCommandType.File
                myPayload.Add(CType(AscW("F"), Byte))
        End Select

        ' For example, File with "\a.txt", "\b.txt" and data '1' gives F, 9, "\a.txt", 9,
        ' "\b.txt", 9, '1', 0.
        myPayload.Add(CType(9, Byte))
        myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(m_p1))

        If Not m_p2 Is Nothing Then
            myPayload.Add(CType(9, Byte))
            myPayload.AddRange(System.Text.Encoding.ASCII.GetBytes(m_p2))
        End If
        If dataByte.HasValue Then
            myPayload.Add(CType(9, Byte))
            myPayload.Add(CByte(AscW(dataByte.Value)))
        End If

        myPayload.Add(CType(0, Byte))

        Me.Payload = myPayload.ToArray()

    End Sub

    Protected Overridable Sub ValidateParameters(ByVal parameter1 As String, ByVal parameter2 As String)
    End Sub

    Protected Friend Overrides Sub OnResponseError(ByVal errorCode As Integer)
        Select Case errorCode
            Case 2 ' ERROR_FILE_NOT_FOUND = 2
                Throw New System.IO.FileNotFoundException
            Case 3 ' ERROR_PATH_NOT_FOUND = 3
                ' Path-not-found becomes DirectoryNotFoundException only for directory commands;
                ' file commands get FileNotFoundException.
                If m_type = FSCommandType.Directory Then
                    Throw New System.IO.DirectoryNotFoundException
                Else
                    Throw New System.IO.FileNotFoundException
                End If
            Case Else
                MyBase.OnResponseError(errorCode)
        End Select
    End Sub

End Class
End Namespace
