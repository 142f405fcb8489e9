' Passes configuration XML to the native DMProcessConfigXML call in aygshell.dll as a
' zero-terminated UTF-16 block built by MarshalHelper. ProcessXML discards the native reply, while
' ProcessQueryXML returns it as a string. Both free each block they hold and turn a nonzero result
' into an ErrObjException carrying that code.
Namespace Helper
Friend Class DeviceConfigurationHelper
    Protected Const PROCESSMSG As Integer = 1
    Protected Const GETMETADATA As Integer = 2

    <Runtime.InteropServices.DllImport("aygshell.dll")> _
    Protected Shared Function DMProcessConfigXML(ByVal pszWXMLIn As IntPtr, ByVal dwFlags As Integer, ByRef pszWXMLOut As IntPtr) As Integer
    End Function

    Public Shared Sub ProcessXML(ByVal Xml As String)
        Dim xmlStr As Byte() = (New System.Text.UnicodeEncoding()).GetBytes(Xml)
        Dim Pointer As IntPtr = MarshalHelper.ByteArr2IntPtr(xmlStr)
        Dim PointerOut As New IntPtr
        Dim retVal As Integer = DMProcessConfigXML(Pointer, PROCESSMSG, PointerOut)
        MarshalHelper.FreeMem(Pointer)
        MarshalHelper.FreeMem(PointerOut)
        ' The message is the fixed text given here, not the GetErrMsg lookup.
        If retVal <> 0 Then Throw New ErrObjException(New ErrObj(retVal, "Konfiguration(XML)"))
    End Sub

    Public Shared Function ProcessQueryXML(ByVal QueryXMLString As String) As String
        Dim xmlStr As Byte() = (New System.Text.UnicodeEncoding()).GetBytes(QueryXMLString)
        Dim PointerIn As IntPtr = MarshalHelper.ByteArr2IntPtr(xmlStr)
        Dim PointerOut As New IntPtr
        Dim retVal As Integer = DMProcessConfigXML(PointerIn, PROCESSMSG, PointerOut)
        MarshalHelper.FreeMem(PointerIn)
        ' The reply block is freed before throwing, so a failure leaves nothing allocated.
        If retVal <> 0 Then
            MarshalHelper.FreeMem(PointerOut)
            Throw New ErrObjException(New ErrObj(retVal, "Konfiguration(XML)"))
        End If
        ' Copy the reply before freeing it, since the string is read up to its terminating zero.
        Dim ret As String = Runtime.InteropServices.Marshal.PtrToStringUni(PointerOut)
        MarshalHelper.FreeMem(PointerOut)
        Return ret
    End Function


End Class
End Namespace
