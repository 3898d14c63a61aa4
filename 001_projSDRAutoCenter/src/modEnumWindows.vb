Option Compare Text
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Text

Module modEnumWindows

    Delegate Function MyDelegateCallBack(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean


    Friend Structure strucWindowInfo
        Public hWnd As IntPtr
        Public Title As String
    End Structure
    Friend VisibleWindows() As strucWindowInfo
    Private errMessage As String

    Private Function EnumWindowProc(ByVal hwnd As Integer, ByVal lParam As Integer) As Boolean
        Dim sb As New StringBuilder(255)
        Try
            ' Invisible and minimized windows are skipped, so they never get a stacking position.
            If IsWindowVisible(CType(hwnd, IntPtr)) And Not IsIconic(CType(hwnd, IntPtr)) Then
                GetWindowText(CType(hwnd, IntPtr), sb, 255)
                WindowList.Add(CStr(hwnd) & ", " & sb.ToString)
            End If

        Catch ex As Exception
            errMessage = ex.Message
            ' Returning False stops EnumWindows from visiting the remaining windows.
            Return False
        End Try
        EnumWindowProc = True

    End Function


    Private WindowList As New ArrayList
    Public Function getWindowList(Optional ByRef errorMessage As String = "") As Boolean

        Dim intCommaPos As Integer
        ' Cleared so repeated calls don't pile up entries from earlier passes.
        WindowList.Clear()
        Try
            Dim myCallBack As MyDelegateCallBack = AddressOf EnumWindowProc ' Specifies the target enumeration callback procedure
            EnumWindows(myCallBack, 0)                                  ' Callback function executed for each application window
            getWindowList = True
        Catch ex As Exception
            getWindowList = False
            errorMessage = errMessage
            Exit Function
        End Try

        ' With no windows this gives an empty array, so the lookups return -1.
        ReDim VisibleWindows(WindowList.Count - 1)
        For i As Integer = 0 To WindowList.Count - 1
            intCommaPos = InStr(CStr(WindowList(i)), ",")                       ' Find first comma
            ' Only the first comma splits, so "1234, A, B" gives handle 1234 and title "A, B".
            VisibleWindows(i).hWnd = CType(Val(Mid(CStr(WindowList(i)), 1, intCommaPos - 1)), IntPtr)   ' put hWnd into array "VisibleWindows"
            ' Trim drops the space added after the comma, along with any edge spaces in the title
            ' itself.
            VisibleWindows(i).Title = Trim(Mid(CStr(WindowList(i)), intCommaPos + 1))    ' put title into array "VisibleWindows"
        Next

    End Function

    ' This function will fill z with the z order for a given window
    Friend Function GetZorder(ByVal hWnd As IntPtr, ByRef z As Integer) As Boolean

        ' Search the VisibleWindows array for the window
        For i As Integer = 0 To VisibleWindows.Length - 1
            ' getWindowList must have run first. The array index, counted from 0 in EnumWindows
            ' order, is the stacking position.
            If VisibleWindows(i).hWnd = hWnd Then
                z = i
                Return True
            End If
        Next
        z = -1
        Return False
    End Function

    ' This function will fill z with the z order for a given window
    Friend Function GetZorder(ByVal strTitle As String, ByRef z As Integer) As Boolean

        ' Search the VisibleWindows array for the window
        For i As Integer = 0 To VisibleWindows.Length - 1
            ' Option Compare Text makes this case-insensitive. With duplicate titles the first
            ' match wins.
            If VisibleWindows(i).Title = strTitle Then
                z = i
                Return True
            End If
        Next
        z = -1
        Return False
    End Function
    Public Declare Function EnumWindows Lib "user32" (ByVal x As MyDelegateCallBack, ByVal y As Integer) As Integer
    Public Declare Auto Function GetWindowText Lib "user32" _
    (ByVal hWnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer
    Public Declare Function IsWindowVisible Lib "user32" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function IsIconic Lib "user32" (ByVal hwnd As IntPtr) As Boolean
End Module
