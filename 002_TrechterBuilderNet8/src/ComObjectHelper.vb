Imports System.Runtime.InteropServices

Public Class ComObjectHelper

    ''' <summary>
    ''' Returns the running object that is registered for the given progId.
    ''' </summary>
    ''' <param name="progId">the progId whose CLSID should be looked up.</param>
    ''' <param name="throwOnError">whether to throw exceptions if invoked code fails. False by default.</param>
    ''' <returns>the ActiveObject instance, or Nothing.</returns>
    Public Shared Function GetActiveObject(progId As String, Optional throwOnError As Boolean = False) As Object
        ' Fails fast before any native call is made.
        If progId Is Nothing Then Throw New ArgumentNullException("progId")

        ' Check that this version of Inventor is installed on the user's machine.
        Dim clsid = Guid.Empty
        Dim hr = CLSIDFromProgIDEx(progId, clsid)

        ' A negative HRESULT means the lookup failed, for example when the progId is not
        ' registered; without throwOnError the caller only gets Nothing.
        If hr < 0 Then
            If throwOnError Then
                Marshal.ThrowExceptionForHR(hr)
            End If

            Return Nothing
        End If

        Dim obj As Object = Nothing
        ' This resolves to the private oleaut32 overload, not this function, because the
        ' arguments are a Guid, an IntPtr and a ByRef Object. It fails when no instance is
        ' registered as running.
        hr = GetActiveObject(clsid, IntPtr.Zero, obj)

        If hr < 0 Then
            If throwOnError Then
                Marshal.ThrowExceptionForHR(hr)
            End If

            Return Nothing
        End If

        Return obj
    End Function

    ''' <summary>
    ''' PreserveSig is left at its default, so the HRESULT comes back as an Integer instead of
    ''' being thrown.
    ''' </summary>
    <DllImport("ole32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function CLSIDFromProgIDEx(<MarshalAs(UnmanagedType.LPWStr)> lpszProgID As String, ByRef lpclsid As Guid) As Integer
    End Function

    ''' <summary>
    ''' With PreserveSig False a failing HRESULT is raised as an exception, not returned.
    ''' </summary>
    <DllImport("ole32.dll", CharSet:=CharSet.Unicode, PreserveSig:=False)>
    Private Shared Sub CoGetObject(pszName As String, <[In]> ByRef pBindOptions As BIND_OPTS3, <[In], MarshalAs(UnmanagedType.LPStruct)> riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppv As Object)
    End Sub

    <DllImport("oleaut32.dll")>
    Private Shared Function GetActiveObject(<MarshalAs(UnmanagedType.LPStruct)> rclsid As Guid, pvReserved As IntPtr, <MarshalAs(UnmanagedType.IUnknown), Out> ByRef ppunk As Object) As Integer
    End Function

    ''' <summary>
    ''' Sequential layout keeps the native field order, so the fields must not be reordered.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure BIND_OPTS3

        Public cbStruct As Integer

        Public grfFlags As Integer

        Public grfMode As Integer

        Public dwTickCountDeadline As Integer

        Public dwTrackFlags As Integer

        Public dwClassContext As Integer

        Public locale As Integer

        Public pServerInfo As IntPtr

        Public hwnd As Integer
    End Structure

End Class
