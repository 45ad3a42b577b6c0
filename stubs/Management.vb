' Stand-in for System.Management (WMI), which throws NotImplementedException under Mono.
' Only the members that ClsConfirm.GetMainDiskFreeSpaceSize calls are here: a
' Win32_LogicalDisk object whose FreeSpace is the real number of free bytes on the file system
' that holds the path named by its DeviceID.
Imports System.IO

Namespace System.Management

    Public Class ManagementObject
        Private ReadOnly objectPath As String
        Private ReadOnly propertyValues As New PropertyDataCollection

        Public Sub New(ByVal path As String)
            objectPath = path
        End Sub

        Public ReadOnly Property Properties() As PropertyDataCollection
            Get
                Return propertyValues
            End Get
        End Property

        ' Reads the object named by the path, for example Win32_LogicalDisk.DeviceID="C:".
        Public Sub [Get]()
            Const key As String = "Win32_LogicalDisk.DeviceID="
            If Not objectPath.StartsWith(key) Then
                Throw New ArgumentException("Not found: " & objectPath)
            End If
            Dim deviceId As String = objectPath.Substring(key.Length).Trim(""""c)
            Dim fullPath As String = Path.GetFullPath(deviceId).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' The file system mounted deepest on the path holds it.
            Dim holder As DriveInfo = Nothing
            Dim holderRoot As String = String.Empty
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Dim root As String = drive.RootDirectory.FullName.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                If fullPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso root.Length > holderRoot.Length Then
                    holder = drive
                    holderRoot = root
                End If
            Next
            If holder Is Nothing Then
                Throw New ArgumentException("Not found: " & objectPath)
            End If
            propertyValues.SetValue("FreeSpace", CULng(holder.TotalFreeSpace))
        End Sub
    End Class

    Public Class PropertyDataCollection
        Private ReadOnly items As New Collections.Generic.Dictionary(Of String, PropertyData)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyData
            Get
                Return items(propertyName)
            End Get
        End Property

        Friend Sub SetValue(ByVal propertyName As String, ByVal value As Object)
            items(propertyName) = New PropertyData(value)
        End Sub
    End Class

    Public Class PropertyData
        Private ReadOnly propertyValue As Object

        Friend Sub New(ByVal value As Object)
            propertyValue = value
        End Sub

        Public ReadOnly Property Value() As Object
            Get
                Return propertyValue
            End Get
        End Property
    End Class

End Namespace
