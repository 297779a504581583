Option Compare Text

Imports System.Runtime.InteropServices
Imports GalnoRia.FindReplace.FindReplaceDialogType
Imports GalnoRia.FindReplace.FindDirection
Imports GalnoRia.FindReplace.basDeclares

Namespace FindReplace
Public Enum FindReplaceDialogType
    Find
    Replace
End Enum

Public Enum FindDirection
    Up
    Down
End Enum

#Region "Class"
Friend Module basDeclares


    'API functions
    Friend Declare Auto Function FindText Lib "Comdlg32" (ByVal lpfr As IntPtr) As IntPtr

    Friend Declare Auto Function ReplaceText Lib "Comdlg32" (ByVal lpfr As IntPtr) As IntPtr

    ''' <summary>
    ''' Without Auto the string is passed as ANSI, which matches the A entry point named in Alias.
    ''' </summary>
    Friend Declare Function RegisterWindowMessage Lib "User32" Alias "RegisterWindowMessageA" ( _
                                                           ByVal message As String) As Integer


    Friend Declare Function DestroyWindow Lib "User32" (ByVal hwnd As IntPtr) As Integer
    Friend Declare Function IsDialogMessage Lib "User32" (ByVal hWnd As IntPtr, _
                                                          ByRef m As Windows.Forms.Message) As Boolean

    Friend Declare Auto Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As IntPtr

End Module

''' <summary>
''' Field order and widths mirror the native FINDREPLACE structure, so reordering or resizing any
''' field shifts every field after it.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
Friend Structure structFindReplace
    ''' <summary>
    ''' Must be set to the marshalled size of this structure before the call.
    ''' </summary>
    Friend cbSize As Integer 'size of the structure
    Friend hwndOwner As IntPtr 'handle to dialog owner window
    Friend hInstance As IntPtr 'handle to an instance of a module containing a dialog box template
    ' when using the FR_ENABLETEMPLATEHANDLE flag 
    Friend findReplaceFlags As Integer 'option flags
    Friend findWhat As IntPtr 'pointer to text to be found
    Friend replaceWith As IntPtr 'pointer to repalcement text
    ''' <summary>
    ''' Short because the native field is 16 bits; the length counts characters, not bytes.
    ''' </summary>
    Friend findWhatLen As Short 'maximum length of findWhat buffer
    Friend replaceWithLen As Short 'maximum length of replaceWith buffer
    Friend custData As IntPtr 'not used
    Friend hookProc As IntPtr 'pointer to hook function
    Friend templateName As IntPtr 'not used
End Structure
#End Region

End Namespace
