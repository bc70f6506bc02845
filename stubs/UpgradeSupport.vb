' Stand-in for the upgrade support library: the native drive-type call and the old XML parser's parse error.
Imports System.IO
Imports System.Xml

Namespace UpgradeSupport.SafeNative
    Public Class kernel32
        ''' <summary>The drive type of a root path, numbered as the Windows call numbers it (4 = remote).</summary>
        Public Shared Function GetDriveType(ByVal root As String) As Integer
            Try
                Select Case New DriveInfo(root).DriveType
                    Case DriveType.Removable : Return 2
                    Case DriveType.Fixed : Return 3
                    Case DriveType.Network : Return 4
                    Case DriveType.CDRom : Return 5
                    Case DriveType.Ram : Return 6
                    Case DriveType.NoRootDirectory : Return 1
                End Select
                Return 0
            Catch ex As ArgumentException
                Return 1
            End Try
        End Function
    End Class
End Namespace

Namespace UpgradeSupport.UpgradeStubs
    Public Class MSXML2_DOMDocument30
        ''' <summary>
        ''' The error of parsing the document's source (the file it was loaded from, else its text), or
        ''' Nothing when it parses.
        ''' </summary>
        Public Shared Function getparseError(ByVal doc As XmlDocument) As Exception
            Try
                Dim copy As New XmlDocument With {.XmlResolver = Nothing}
                If doc.BaseURI <> "" Then copy.Load(doc.BaseURI) Else copy.LoadXml(doc.OuterXml)
                Return Nothing
            Catch ex As Exception
                Return ex
            End Try
        End Function
    End Class
End Namespace
