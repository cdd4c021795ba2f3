Module modUtil

#Region " Variables "

#Region " Member Variables "

    ''' <summary>
    ''' Buffer capacity for INI reads, in characters. Longer values come back cut to this
    ''' length.
    ''' </summary>
    Friend Const MAX_SIZE As Integer = 10000
    Friend Const BATCH_WIDTH As Integer = 5

#End Region

#End Region

#Region " Methods and Properties: modUtil "

#Region " Methods: Declarations "

    ''' <summary>
    ''' Writes a section and key value to the specified INI file (filePath).
    ''' <param name="lpApplication">The section.</param>
    ''' <param name="lpKeyName">The key.</param>
    ''' <param name="lpString">The value of the key.</param>
    ''' <param name="lpFileName">The path of the INI file.</param>
    ''' </summary>
    Friend Declare Auto Function WritePrivateProfileString Lib "kernel32" (ByVal lpApplication As String, _
    ByVal lpKeyName As String, _
    ByVal lpString As String, _
    ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Retrieves a value for a key from the specified section of a specified INI file (filePath).
    ''' <param name="lpApplicationName">The section (without brackets). Passing a null (Nothing) value causes the lpReturned_string buffer to be filled with a list of the sections in the INI file.</param>
    ''' <param name="lpKeyName">The key to search for.</param>
    ''' <param name="lpDefault">Default value of the key (if the key is not found, this value will be returned).</param>
    ''' <param name="lpReturnedString">The destination/receiving buffer for the value in the file.</param>
    ''' <param name="nSize">Maximum size of the output buffer.</param>
    ''' <param name="lpFileName">The path of the INI file.</param>
    ''' <returns>Returns the number of bytes in the buffer buf.</returns>
    ''' </summary>
    Friend Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As System.Text.StringBuilder, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

#End Region

#Region " Methods: Fix/UnfixDir "

    ''' <summary>
    ''' Adds exactly one trailing backslash, because paths elsewhere are joined by plain
    ''' concatenation. For example, "Cache" becomes "Cache\".
    ''' </summary>
    Friend Function FixDir(ByVal dirName As String) As String

        If Not dirName.EndsWith("\") Then
            Return dirName + "\"
        Else
            Return dirName
        End If

    End Function

    ''' <summary>
    ''' Removes at most one trailing backslash.
    ''' </summary>
    Friend Function UnfixDir(ByVal dirName As String) As String
        If dirName.EndsWith("\") Then
            Return Left(dirName, dirName.Length - 1)
        Else
            Return dirName
        End If
    End Function

#End Region

#End Region

End Module
