' Registers and unregisters COM servers and type libraries, optionally for the current user only.
' Per-user mode sets OAPERUSERTLIBREG in the process environment and uses RegOverridePredefKey to
' point this process's HKEY_CLASSES_ROOT at a subkey of HKEY_CURRENT_USER, so registration writes
' land under the user; MapHKCLasses2HKCU("null") removes the redirect. RegisterServer calls a
' DLL's registration export through a raw function pointer and restores the mapping afterwards,
' while RegisterTLib registers or unregisters a type library.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices.ComTypes
Imports System.Security
Imports System.Diagnostics

Public Class RegCOMServer

    ''' <summary>
    ''' Passing 0 as the new key restores the default mapping; the override applies to the calling
    ''' process only.
    ''' </summary>
    <DllImport("advapi32.dll", EntryPoint:="RegOverridePredefKey", SetLastError:=True)> _
    Private Shared Function RegOverridePredefKey(ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer
    End Function
    Private Const ERROR_SUCCESS As Short = 0

    ' see http://msdn.microsoft.com/library/en-us/winui/winui/windowsuserinterface/resources/registry/registrykeysandvalues.asp
    Private Const HKEY_CLASSES_ROOT As Integer = &H80000000
    Private Const HKEY_CURRENT_USER As Integer = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_QUERY_VALUE As Integer = &H1
    Private Const KEY_READ As Integer = &H19
    Private Const KEY_ALL_ACCESS As Integer = &H3F

    Private Enum RegKind
        RegKind_Default = 0
        RegKind_Register = 1
        RegKind_None = 2
    End Enum
    ''' <summary>
    ''' PreserveSig False turns a failing HRESULT into a thrown exception instead of a return value.
    ''' </summary>
    <DllImport("oleaut32.dll", EntryPoint:="LoadTypeLibEx", CharSet:=CharSet.Unicode, PreserveSig:=False)> _
    Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, ByVal kind As RegKind, <MarshalAs(UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
    End Function

    ''' <summary>
    ''' ANSI alias, so the subkey goes as an ANSI string; the opened handle comes back through
    ''' phkResult.
    ''' </summary>
    Private Declare Function RegOpenKeyEx Lib _
      "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As _
      Integer, ByVal lpSubKey As String, ByVal ulOptions As _
      Integer, ByVal samDesired As Integer, ByRef phkResult As _
      Integer) As Integer

    Private Declare Function RegCloseKey Lib "advapi32.dll" _
      (ByVal hKey As Integer) As Integer

    ''' <summary>
    ''' These return HRESULTs; RegisterTLib treats 0 as success and anything else as failure.
    ''' </summary>
    Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" (ByVal szFile As String, ByRef TPpTypeLib As ITypeLib) As Integer
    Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" (ByVal ptlib As ITypeLib2, ByVal szFullPath As String, ByVal szHelpDir As String) As Integer
    Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" (ByRef LibID As System.Guid, ByVal nVerMajor As Int16, ByVal nVerMinor As Int16, ByVal lCID As Integer, ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Integer
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As Integer) As Integer

    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" _
        (ByVal lpLibFileName As String) As Integer
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Integer, _
       ByVal lpProcName As String) As Integer

    ''' <summary>
    ''' Used only to call a function pointer: the export address goes in as lpPrevWndFunc and the
    ''' export's return value comes back as the result.
    ''' </summary>
    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hWnd As Int32, ByVal Msg As UInt32, ByVal wParam As UIntPtr, ByVal lParam As IntPtr) As Int32
    Private Delegate Function DllSelfRegister() As Integer
    ''' <summary>
    ''' Parameterless signature of the oleaut32 export of the same name, used by QuickInvoke to wrap
    ''' its address.
    ''' </summary>
    Private Delegate Function OaEnablePerUserTLibRegistration() As Integer

    ''' <summary>
    ''' Returns True only when RegOverridePredefKey succeeds; an empty argument means
    ''' Software\Classes, and "null" in any case removes the redirect instead of setting one.
    ''' </summary>
    Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean
        On Error Resume Next

        Dim hSubKey As Integer = 0
        Dim ret As Integer = 0
        MapHKCLasses2HKCU = False
        If HKCUSubKey = "" Then HKCUSubKey = "Software\Classes"
        If LCase(HKCUSubKey) = "null" Then
            ret = RegOverridePredefKey(HKEY_CLASSES_ROOT, 0)
            RegCloseKey(hSubKey)
            If ret = ERROR_SUCCESS Then MapHKCLasses2HKCU = True
        Else
            setOAPERUSERTLIBREG()
            ' Full access is requested because registration writes through the redirected root.
            ret = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, 0, KEY_ALL_ACCESS, hSubKey)
            ' Both handle and status are checked; if the subkey cannot be opened,
            ' HKEY_CLASSES_ROOT is left unchanged and the result stays False.
            If hSubKey <> 0 And ret = ERROR_SUCCESS Then
                ret = RegOverridePredefKey(HKEY_CLASSES_ROOT, hSubKey)
                RegCloseKey(hSubKey)
                If ret = ERROR_SUCCESS Then MapHKCLasses2HKCU = True
            End If
        End If
        Err.Clear()
    End Function
    ''' <summary>
    ''' Sets OAPERUSERTLIBREG to "1" for this process, and for the user when ForAllProcesses, unless
    ''' it already reads "1"; ForceIT sets it anyway. An unset variable compares unequal to "1", so
    ''' it is set and read back, giving True.
    ''' </summary>
    Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ByVal ForceIT As Boolean = False) As Boolean
        Dim tstr As String = ""
        Dim retBool As Boolean = False
        tstr = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
        If tstr <> "1" Or ForceIT = True Then
            System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
            If ForAllProcesses Then System.Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
            tstr = ""
            tstr = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
            If tstr = "1" Then retBool = True
        Else
            retBool = True
        End If
        Return retBool
    End Function
    ''' <summary>
    ''' Per-user mode is switched on before the file check and is not undone here. Returns False for
    ''' a missing file, a failed load, or a nonzero HRESULT from the register or unregister call.
    ''' </summary>
    Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
        Dim retval As Integer
        Dim ptlibAttr As IntPtr
        Dim tlibAttr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR
        Dim tlib2 As ITypeLib2 = Nothing
        On Error Resume Next
        setOAPERUSERTLIBREG()
        MapHKCLasses2HKCU("Software\Classes")
        If Not My.Computer.FileSystem.FileExists(strFile) Then
            RegisterTLib = False
            Exit Function
        End If
        retval = LoadTypeLib(strFile, tlib2)
        If retval = 0 Then
            If bRegister Then
                'register the type lib.
                retval = RegisterTypeLib(tlib2, strFile, vbNullString)
                If retval = 0 Then
                   RegisterTLib = True
                Else
                      RegisterTLib = False
                End If
            Else
                'unregister the type library.
                tlib2.GetLibAttr(ptlibAttr)
                ' The attribute block is copied into a managed structure so its GUID, version,
                ' locale and platform identify the registration to remove.
                tlibAttr = CType(Marshal.PtrToStructure(ptlibAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR)), System.Runtime.InteropServices.ComTypes.TYPELIBATTR)
                retval = UnRegisterTypeLib(tlibAttr.guid, tlibAttr.wMajorVerNum _
                       , tlibAttr.wMinorVerNum, tlibAttr.lcid, tlibAttr.syskind)

                tlibAttr = Nothing
                ' The pointer from GetLibAttr is handed back only after its contents were copied.
                tlib2.ReleaseTLibAttr(ptlibAttr)

                If retval = 0 Then
                   RegisterTLib = True
                Else
                      RegisterTLib = False
                End If
            End If
        Else
            RegisterTLib = False
        End If
    End Function
    ''' <summary>
    ''' The export is resolved at run time rather than declared, so a missing entry point does not
    ''' fail at bind time; it then returns False.
    ''' </summary>
    Public Function OaEnablePerUserRegistration() As Boolean
        On Error Resume Next
        ' QuickInvoke returns a boxed Integer, or Nothing on failure; Object.Equals compares it
        ' with 0, so S_OK gives True and Nothing gives False.
        Return Object.Equals(Me.QuickInvoke("oleaut32.dll", "OaEnablePerUserTLibRegistration", GetType(OaEnablePerUserTLibRegistration)), 0)
    End Function

    ''' <summary>
    ''' Loads the library, resolves the export by name, wraps it in a delegate of the given type and
    ''' invokes it with no arguments, so that type must take none; errors are swallowed and any
    ''' failed step leaves Nothing.
    ''' </summary>
    Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object
        On Error Resume Next
        Dim Pfn As Integer = 0
        Dim hLibModule As Integer = 0
        Dim myResult As Object = Nothing
        hLibModule = LoadLibrary(FileName)
        If hLibModule <> 0 Then
            Pfn = GetProcAddress(hLibModule, MethodName)
            If Pfn <> 0 Then
                'https://msdn.microsoft.com/en-us/library/system.runtime.interopservices.marshal.getdelegateforfunctionpointer(v=vs.110).aspx
                myResult = Marshal.GetDelegateForFunctionPointer(CType(Pfn, IntPtr), DelegateFunctionType).DynamicInvoke()
            End If
            ' Frees the library whether or not the export was found, balancing the LoadLibrary
            ' above.
            FreeLibrary(hLibModule)
        End If
        Return myResult
    End Function
    ''' <summary>
    ''' Calls DllRegisterServer or DllUnregisterServer and returns True when it returns 0, False
    ''' when the library or the export is not found. When RegisterGlobally is False,
    ''' HKEY_CLASSES_ROOT is redirected for the call and restored afterwards.
    ''' </summary>
    Public Function RegisterServer(ByRef DllServerPath As String _
    , ByRef bRegister As Boolean _
    , Optional ByVal RegisterGlobally As Boolean = True) _
    As Boolean
        Dim hLibModule As Integer
        Dim Pfn As Integer
        Dim wasMapped As Boolean = False
        ' The redirect is set before the DLL is loaded so its registration writes to HKCR go to
        ' HKCU\Software\Classes.
        If RegisterGlobally = False Then
            MapHKCLasses2HKCU("Software\Classes")
            wasMapped = True
        End If
        Try
            hLibModule = LoadLibrary(DllServerPath)
            If bRegister Then
                Pfn = GetProcAddress(hLibModule, "DllRegisterServer")
            Else
                Pfn = GetProcAddress(hLibModule, "DllUnregisterServer")
            End If
            ' A Return here still runs the Finally block, which frees the library and removes the
            ' redirect once, clearing wasMapped.
            If hLibModule = 0 Or Pfn = 0 Then Return False
            ' Only a result of 0 counts as success, so S_FALSE (1) also returns False.
            If CallWindowProc(Pfn, 0, 0, 0, 0) = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
           ' wasMapped is cleared before restoring so the Finally block does not restore a second
           ' time; the function then yields its default False.
           If wasMapped Then
              wasMapped = False
              MapHKCLasses2HKCU("null")
           End If
        Finally
           Try
                If hLibModule <> 0 Then
                   FreeLibrary(hLibModule)
                End If
                If wasMapped Then
                    wasMapped = False
                    MapHKCLasses2HKCU("null")
                End If
           Catch ex As Exception
              If wasMapped Then
                    wasMapped = False
                    MapHKCLasses2HKCU("null")
               End If
            End Try
        End Try
        ' Reached only after an exception was caught, so the function returns its default False.
        If wasMapped Then
            wasMapped = False
            MapHKCLasses2HKCU("null")
        End If
    End Function


End Class
