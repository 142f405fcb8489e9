Namespace Helper
Friend Class MarshalHelper
    Private Const LMEM_FIXED As Integer = &H0
    Private Const LMEM_ZEROINIT As Integer = &H40
    ''' <summary>
    ''' Fixed, zero-filled memory, so any byte not copied over stays 0.
    ''' </summary>
    Private Const LPTR As Integer = (LMEM_FIXED Or LMEM_ZEROINIT)

    Private Declare Function LocalAlloc Lib "Coredll.dll" (ByVal wFlags As Integer, ByVal wBytes As Integer) As IntPtr
    Private Declare Function LocalFree Lib "Coredll.dll" (ByVal hMem As IntPtr) As Integer

    ''' <summary>
    ''' Always returns 0, whatever LocalFree reports.
    ''' </summary>
    Public Shared Function FreeMem(ByVal hMem As IntPtr) As Integer
        LocalFree(hMem)
        Return 0
    End Function

    ''' <summary>
    ''' Copies the bytes into a block two bytes longer, so two zero bytes end it, as a UTF-16
    ''' string needs. The caller frees the block with FreeMem.
    ''' </summary>
    Public Shared Function ByteArr2IntPtr(ByVal ByteArr As Byte()) As IntPtr
        Dim pointer As IntPtr = LocalAlloc(LPTR, ByteArr.Length + 2)
        Runtime.InteropServices.Marshal.Copy(ByteArr, 0, pointer, ByteArr.Length)
        Return pointer
    End Function

    Public Shared Function String2IntPtr(ByVal vs_string As String) As IntPtr
        ' Two bytes per UTF-16 char plus two zero bytes as terminator, so "abc" needs 8.
        Dim numBytes As Integer = ((vs_string.Length * 2) + 2)
        Dim pointer As IntPtr
        Try
            pointer = LocalAlloc(LPTR, numBytes)
            Dim ByteArr As Byte() = (New System.Text.UnicodeEncoding()).GetBytes(vs_string)
            Runtime.InteropServices.Marshal.Copy(ByteArr, 0, pointer, ByteArr.Length)
            Return pointer
        Catch
            LocalFree(pointer)
            Return IntPtr.Zero
        End Try
    End Function
End Class
End Namespace
