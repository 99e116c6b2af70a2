''' <summary>
''' Wraps the Win32 DefineDosDevice call to map a drive letter onto a target path and to remove that
''' mapping. DriveMount passes no flags; DriveUnMount passes the remove and exact-match flags so
''' only the definition that points at mountPath is dropped. Exceptions are swallowed, so both
''' methods return 0 on failure.
''' </summary>
Public Class myWIN32API

#Region " DefineDosDevice API "

    '''<summary>Mount or UnMount a drive to a drive network folder </summary>
    Private Declare Function DefineDosDevice Lib "kernel32" Alias "DefineDosDeviceA" (ByVal dwFlags As Integer, ByVal lpDeviceName As String, Optional ByVal lpTargetPath As String = Nothing) As Integer

    Const DDD_RAW_TARGET_PATH As Integer = &H1
    Const DDD_REMOVE_DEFINITION As Integer = &H2
    Const DDD_EXACT_MATCH_ON_REMOVE As Integer = &H4
    Const DDD_NO_BROADCAST_SYSTEM As Integer = &H8

#End Region

    Public Function DriveMount(ByVal driveLetter As String, ByVal mountPath As String) As Integer
        Dim rval As Integer = 0
        Try
            rval = DefineDosDevice(0, driveLetter, mountPath)
        Catch ex As Exception

        End Try
        Return rval
    End Function

    Public Function DriveUnMount(ByVal driveLetter As String, ByVal mountPath As String) As Integer
        Dim rval As Integer = 0
        Try
            rval = DefineDosDevice(DDD_REMOVE_DEFINITION + DDD_EXACT_MATCH_ON_REMOVE, driveLetter, mountPath)
        Catch ex As Exception

        End Try
        Return rval
    End Function
End Class
