Imports System.Runtime.InteropServices

''' <summary>
''' Wraps the kernel32 activation context calls so a manifest can steer which side-by-side assembly
''' gets loaded. Expected order: CreateContext, ActivateContext, load, DeactivateContext with the
''' returned cookie, then ReleaseContext or Dispose.
''' </summary>
Public Class SimConnect_ActivationContextHelper
    Implements IDisposable

#Region "Structures"
    ''' <summary>
    ''' Field order mirrors the Win32 ACTCTX structure. cbSize must hold its marshalled size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ACTCTX
        Public cbSize As Integer
        Public dwFlags As UInteger
        Public lpSource As String
        Public wProcessorArchitecture As UShort
        Public wLangId As UShort
        Public lpAssemblyDirectory As String
        Public lpResourceName As String
        Public lpApplicationName As String
    End Structure

#End Region

#Region "Activation context flags"
    ''' <summary>
    ''' Tells CreateActCtx to read lpAssemblyDirectory.
    ''' </summary>
    Const ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID As Integer = &H4
#End Region

#Region "Windows API"
    <DllImport("KERNEL32.dll", EntryPoint:="CreateActCtx", SetLastError:=True)>
    Private Shared Function CreateActCtx(ByRef context As ACTCTX) As IntPtr
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="ActivateActCtx", SetLastError:=True)>
    Private Shared Function ActivateActCtx(ByVal hActCtx As IntPtr, _
    ByRef lpCookie As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="DeactivateActCtx")>
    Private Shared Function DeactivateActCtx(ByVal dwFlags As UInteger, _
    ByVal lpCookie As IntPtr) As Boolean
    End Function

    <DllImport("KERNEL32.dll", EntryPoint:="ReleaseActCtx")>
    Private Shared Function ReleaseActCtx(ByVal hActCtx As IntPtr) As Boolean
    End Function
#End Region

    Private m_hActCtx As IntPtr = IntPtr.Zero

    ' The clean up code is in this sub
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Clear runs at most once through Dispose. Later calls only set the flag again.
        If Not Me.disposedValue Then
            Me.Clear()
        End If

        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Clear()
        ' Release the activation context when done.
        If m_hActCtx <> IntPtr.Zero Then
            ReleaseActCtx(m_hActCtx)
            m_hActCtx = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' This is an ordinary method, not a constructor. The field initializer already sets the handle
    ''' to zero.
    ''' </summary>
    Public Sub ActivationContextHelper()
        m_hActCtx = IntPtr.Zero
    End Sub

    Public Function CreateContext(manifestPath As String, rootfolder As String, ByRef dwError As UInteger) As Boolean
        ' Populate activation context data structure.
        Dim contextInfo As New ACTCTX()
        contextInfo.cbSize = Marshal.SizeOf(GetType(ACTCTX))
        contextInfo.dwFlags = 0
        contextInfo.lpSource = manifestPath
        ' Set the lpAssemblyDirectory to the installation
        ' directory of the application
        contextInfo.lpAssemblyDirectory = rootfolder
        ' This replaces the 0 set above, so this flag is the only one passed.
        contextInfo.dwFlags = ACTCTX_FLAG_ASSEMBLY_DIRECTORY_VALID

        Try
            ' Create the activation context.
            m_hActCtx = CreateActCtx(contextInfo)

            ' INVALID_HANDLE_VALUE (-1) means no context was made; no handle is kept then.
            If m_hActCtx = New IntPtr(-1) Then
                m_hActCtx = IntPtr.Zero
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ActivateContext(ByRef dwError As UInteger) As IntPtr
		' Actctx cookie is a ULONG_PTR, pointer-sized, so it is kept
		' in an IntPtr on 32-bit and 64-bit processes alike.
		Dim ulpActCtx As IntPtr = IntPtr.Zero

		Try
            ' Activate the activation context. Get the returning
            ' ulpActCtxt cookie which is a pointer to previous
            ' activation context.
            If Not ActivateActCtx(m_hActCtx, ulpActCtx) Then dwError = CUInt(Marshal.GetLastWin32Error())
        Catch ex As Exception
            dwError = CUInt(ex.HResult And &HFFFFFFFFL)
        End Try
        ' This is the cookie DeactivateContext expects. It stays zero if activation failed, and
        ' dwError then holds the Win32 error or the exception's HRESULT.
        Return ulpActCtx
    End Function

    Public Function DeactivateContext(cookie As IntPtr, ByRef dwError As UInteger) As Boolean

        Try
            ' Deactivate activation context
            Return DeactivateActCtx(0, cookie)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function ReleaseContext(ByRef dwError As UInteger) As Boolean

        Try
            ' Release activation context handle
            ReleaseActCtx(m_hActCtx)
            ' Zeroing the handle stops a later Clear or Dispose from releasing it a second time.
            m_hActCtx = IntPtr.Zero
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private disposedValue As Boolean = False        ' To detect redundant calls

End Class
