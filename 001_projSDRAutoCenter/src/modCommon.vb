Option Compare Text
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.EventArgs
Imports System.Globalization.CultureInfo
Imports System.IO
Imports System.Math
Imports System.Net
Imports System.Reflection
Imports System.Text
Imports System.Xml.XPath
Imports Microsoft.VisualBasic.FileIO.TextFieldParser
Imports Microsoft.Win32

Imports SSDRlib
Imports SSDRlib.SharedCode


Module modCommon
#Region "Typedefs"
    '============================================================================================================================================
    ' Taskbar AutoHide

    'Procedure to set the window position
    Public Declare Function SetWindowPos Lib "user32" (ByVal hwnd As Integer, ByVal hWndInsertAfter As Integer,
                                       ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer,
                                       ByVal wFlags As Integer) As Integer

    'SetWindowPos Flags
    Public Const SWP_ASYNCWINDOWPOS As Integer = &H4000
    Public Const SWP_NOACTIVATE As Integer = &H10
    Public Const SWP_NOMOVE As Integer = &H2
    Public Const SWP_NOSIZE As Integer = &H1
    Public Const FLAGS As Boolean = True

    'SetWindowPosition Z Order Params
    Public Const HWND_TOP As Integer = 0
    Public Const HWND_BOTTOM As Integer = 1
    Public Const HWND_TOPMOST As Integer = -1
    Public Const HWND_NOTOPMOST As Integer = -2

    '====================================================================================================================================================
    ' -- WindowCenter Global Constants for MOVE Method --
    Public Const vbWindowCenter As Short = 0
    Public Const vbWindowTopLeft As Short = 1
    Public Const vbWindowTopCenter As Short = 2
    Public Const vbWindowTopRight As Short = 3
    Public Const vbWindowLeftCenter As Short = 4
    Public Const vbWindowRightCenter As Short = 5
    Public Const vbWindowBottomLeft As Short = 6
    Public Const vbWindowBottomCenter As Short = 7
    Public Const vbWindowBottomRight As Short = 8

    ' ASCII record separator
    Public Const vbRs As String = ChrW(30)
    Public Enum enumPosition As Byte
        POSITION_TOP_LEFT
        POSITION_TOP_CENTER
        POSITION_TOP_RIGHT
        POSITION_CENTER_LEFT
        POSITION_CENTER
        POSITION_CENTER_RIGHT
        POSITION_BOTTOM_LEFT
        POSITION_BOTTOM_CENTER
        POSITION_BOTTOM_RIGHT
    End Enum
    '====================================================================================================================================================
    ' -- Constants for FindExecutableA --
    Public Enum enumCanOpenFileReturnCodes As Byte
        ''' <summary>
        ''' NoError is 0, which matches the "return=0" convention in CanOpenFile's header.
        ''' </summary>
        NoError
        NotFound
        NoDefault
        UnknownError
    End Enum
    '====================================================================================================================================================
    ' -- TypeDefs --
    Public Structure APPBARDATA
        Dim cbSize As Integer
        Dim hwnd As Integer
        Dim uCallbackMessage As Integer
        Dim uEdge As Integer
        Dim rc As RECT
        Dim lParam As Integer
    End Structure

    Public Structure RECT
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer
    End Structure

    Public Declare Function GetNTuserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Public Declare Function GetFocus Lib "user32.dll" () As IntPtr
    Public Declare Function SetFocusAPI Lib "user32.dll" Alias "SetFocus" (ByVal hwnd As Integer) As Integer

    Public Declare Function SHAppBarMessage Lib "shell32.dll" (ByVal dwMessage As Integer, ByRef pData As APPBARDATA) As IntPtr

    Public Declare Function GetForegroundWindow Lib "user32.dll" () As IntPtr
    Public Declare Function SetForegroundWindow Lib "user32.dll" (ByVal hwnd As IntPtr) As Boolean
    Public Declare Function GetWindowTextLength Lib "user32.dll" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetTopWindow Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function GetWindowText Lib "user32.dll" Alias "GetWindowTextA" (ByVal hwnd As IntPtr, ByVal lpString As String, ByVal nMaxCount As Integer) As Integer

    Public Declare Function FindExecutable Lib "shell32.dll" Alias "FindExecutableA" (ByVal lpFile As String, ByVal lpDirectory As String, ByVal lpResult As StringBuilder) As Integer

    '====================================================================================================================================================
    '  -- Public Constants --
    Public Const ABM_NEW As Short = &H0
    Public Const ABM_REMOVE As Short = &H1
    Public Const ABM_QUERYPOS As Short = &H2
    Public Const ABM_SETPOS As Short = &H3
    Public Const ABM_GETSTATE As Short = &H4
    Public Const ABM_GETTASKBARPOS As Short = &H5
    Public Const ABM_ACTIVATE As Short = &H6
    Public Const ABM_GETAUTOHIDEBAR As Short = &H7
    Public Const ABM_SETAUTOHIDEBAR As Short = &H8
    Public Const ABM_WINDOWPOSCHANGED As Short = &H9
    Public Const ABS_AUTOHIDE As Short = &H1
    Public Const ABS_ALWAYSONTOP As Short = &H2
    Public Const ABS_BOTH As Short = &H3


    '====================================================================================================================================================
    ' -- Public Variables --
    Public MyInfo As ProgramInformation

    Public AbortProgram As Boolean = False
    Public ExitInProgress As Boolean = False

    'Known colors and their names
    Public KnownColorNames As New List(Of String)

#End Region ' TypeDefs
#Region "Functions"
    '=========================================================================================================================
    '                  FUNCTIONS
    ' Decimal ............. DecimalSeparator .......Returns the separator for decimal numbers
    ' Function ............ GetProgramVersion ......Returns the program version from the assembly properties
    ' Sub ................. SuspendProgram .........Suspends program operation
    '=========================================================================================================================

    '*************************************************************************************************************************
    '   Decimal Separator
    '   Purpose:  This function returns the separator for decimal numbers.
    '=============================================================================================================================
    Public ReadOnly Property DecimalSeparator() As String
        Get
            ' This is read from CurrentCulture on every call. It is "," under many European
            ' cultures and "." after SetInvariantCulture.
            Return CurrentCulture.NumberFormat.NumberDecimalSeparator
        End Get
    End Property

    '*************************************************************************************************************************
    '   My GUID
    '   Purpose:  Returns the GUID of the executing assembly in the form "{guid}"
    '=============================================================================================================================
    Public ReadOnly Property MyGUID() As String
        Get
            Dim MyAssembly As Assembly = Assembly.GetExecutingAssembly()
            Dim AssemblyGuid As Guid = Nothing
            Dim GuidAttr As System.Runtime.InteropServices.GuidAttribute =
                CType(Attribute.GetCustomAttribute(MyAssembly, GetType(System.Runtime.InteropServices.GuidAttribute)), System.Runtime.InteropServices.GuidAttribute)
            ' The assembly must carry a GuidAttribute. Otherwise GuidAttr is Nothing and reading
            ' Value throws.
            Return "{" & GuidAttr.Value.ToLower() & "}"
        End Get
    End Property

    '*********************************************************************************************************************
    '  Get ApplicationVersion  
    '  Purpose: Returns the program version from the assembly properties
    '*********************************************************************************************************************
    Public Function GetProgramVersion(Optional ByVal NrDots As Integer = 2) As String
        Dim StrVer As String
        Dim iDot1 As Integer
        Dim iDot2 As Integer
        Dim iDot3 As Integer
        Dim iDot4 As Integer

        ' Get full version string returned in the form "#.#.yy.ddd"
        StrVer = Application.ProductVersion
        iDot1 = InStr(StrVer, ".")
        iDot2 = InStr(iDot1 + 1, StrVer, ".")
        iDot3 = InStr(iDot2 + 1, StrVer, ".")
        iDot4 = InStr(iDot3 + 1, StrVer, ".")

        ' Extract only the required version elements
        Select Case NrDots
            Case 0 : If iDot1 = 0 Then Return StrVer
                Return Microsoft.VisualBasic.Left$(StrVer, iDot1 - 1)
            Case 1 : If iDot2 = 0 Then Return StrVer
                Return Microsoft.VisualBasic.Left$(StrVer, iDot2 - 1)
            Case 2 : If iDot3 = 0 Then Return StrVer
                Return Microsoft.VisualBasic.Left$(StrVer, iDot3 - 1)
            Case 3 : If iDot4 = 0 Then Return StrVer
                Return Microsoft.VisualBasic.Left$(StrVer, iDot4 - 1)
            Case Else : Return StrVer
        End Select

    End Function

    '******************************************************************************************************************
    '   Get Properties
    '   Purpose:  This function retrieves the properties for the specified object
    '   Usage:  bRetValue = GetProperties(objPage, strList)
    '       objPage (I) - An object to return the properties for
    '       strList (O) - A string list to return the property names
    '       ErrMsg (O) - Optional error message to return if the function returns "false"
    '   Returns: TRUE if the property values were read correctly, FALSE if there were any errors
    '  
    '******************************************************************************************************************
    Public Function GetProperties(ByVal obj As Object, ByRef strList As List(Of String), Optional ByRef ErrMsg As String = "") As Boolean
        Dim xPropDesc As System.ComponentModel.PropertyDescriptorCollection
        Dim xPropDescEnum As System.Collections.IEnumerator

        ' strList must already exist. It is cleared before names are added, so it holds only this
        ' object's property names. A Nothing list ends in the Catch with False.
        Try

            'get the properties
            xPropDesc = System.ComponentModel.TypeDescriptor.GetProperties(obj)

            'add each property name to the list
            strList.Clear()

            xPropDescEnum = xPropDesc.GetEnumerator
            Do While xPropDescEnum.MoveNext
                Dim oPropDesc As System.ComponentModel.PropertyDescriptor =
                    CType(xPropDescEnum.Current, System.ComponentModel.PropertyDescriptor)

                strList.Add(oPropDesc.Name)
            Loop

            Return True

        Catch Ex As Exception
            ErrMsg = Ex.Message

            Return False
        End Try
    End Function

    '*********************************************************************************************************************
    '  Get Registry Time
    '  Purpose: Returns a time variable containing the value that is stored in the registry
    '*********************************************************************************************************************
    Public Function GetRegistryTime(ByRef Section As String, ByRef Key As String, ByRef DefaultValue As String) As Date
        ' GetSetting reads the per-user VB and VBA Program Settings store under the product name.
        ' The default string goes through the same parsing as a stored value.
        Dim ValueStr As String

        ' === Read the value from the registry
        ValueStr = Trim(UCase(GetSetting(Application.ProductName, Section, Key, DefaultValue)))
        Return GetTimeFromString(ValueStr)

    End Function

    '*********************************************************************************************************************
    '  Get Sum Of Digits
    '  Purpose: Returns the sum of the decimal digits of the specified number
    '*********************************************************************************************************************
    Public Function GetSumOfDigits(ByVal X As Integer) As Integer
        Dim strNumber As String = X.ToString()
        Dim DigitSum As Integer = 0

        For nn As Integer = 1 To strNumber.Length
            ' Val of the "-" sign is 0, so a negative number sums the digits of its absolute
            ' value. -472 gives 13.
            DigitSum = CInt(DigitSum + Val(Mid(strNumber, nn, 1)))
        Next nn

        Return DigitSum
    End Function

    '******************************************************************************************************************
    '   Get File from Internet
    '   Purpose:  This function retrieves a file from the Internet and saves it to disk
    '   Usage:  bRetValue = GetFileFromInternet(DataURL, FileName, FilePath [, Overwrite] [, ErrMsg)
    '       DataURL (I) - The URL to download the file from
    '       FileName (I) - The name of the file to download
    '       FilePath (I) - The directory where the file will be saved on the local computer
    '       Overwrite (I) - Optional argument to force overwrite if file already exists in the directory
    '       ErrMsg (O) - Optional error message to return if the function returns "false"
    '   Returns: TRUE if the file was downloaded successfully, FALSE if there were any errors
    '  
    '******************************************************************************************************************
    Public Function GetFileFromInternet(ByVal DataURL As String, ByVal FileName As String, ByVal FilePath As String, Optional ByVal Overwrite As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        Try
            ' ==== Construct the complete file names
            If Microsoft.VisualBasic.Right$(FilePath, 1) <> "\" Then FilePath = FilePath & "\"
            Dim LocalFile As String = FilePath & FileName
            If Microsoft.VisualBasic.Right$(DataURL, 1) <> "/" Then DataURL = DataURL & "/"
            Dim URLfile As String = DataURL & FileName

            ' === Overwrite if destination file already exists
            If File.Exists(LocalFile) Then
                If Overwrite Then
                    ' The existing file is deleted before the download starts, so a failed
                    ' download leaves no file at LocalFile.
                    File.Delete(LocalFile)
                Else
                    ' This ApplicationException is not a WebException, so the Catch below does not
                    ' handle it. It leaves the function instead of returning False. The same holds
                    ' for I/O errors from File.Delete.
                    Throw New ApplicationException("Destination file already exists.")
                End If
            End If

            ' ==== Copy the file
            System.Windows.Forms.Application.DoEvents()
            ' DownloadFile blocks until the transfer ends. Pending UI messages are processed once
            ' before it starts.
            Dim wc As WebClient = New WebClient
            wc.DownloadFile(URLfile, LocalFile)

            ' ==== Successful
            Return True

        Catch WebExcp As WebException
            ErrMsg = "Error getting file from the web site." & vbNewLine & vbNewLine _
                    & "URL = " & DataURL & FileName & vbNewLine & vbNewLine _
                    & WebExcp.Message

            Return False

        End Try

    End Function

    '******************************************************************************************************************
    '   Get Text From Internet
    '   Purpose:  This function reads a file from the Internet and returns its contents as a text variable
    '   Usage:  bRetValue = GetTextFromInternet( DataURL, FileName, FileText, ErrMsg)
    '       DataURL (ref I) - The URL of the file on the Internet
    '       FileName (ref I) - The name of the file on the Internet
    '       FileText (ref O) - Return variable containing the file text
    '       ErrMsg (ref O) - Optionam error message to return if the function returns "false"
    '   Returns: TRUE of the file text was read and returned correctly, FALSE if there were any errors
    '  
    '******************************************************************************************************************
    Public Function GetTextFromInternet(ByVal DataURL As String _
                                                  , ByVal FileName As String _
                                                  , ByRef FileText As String _
                                                  , Optional ByRef ErrMsg As String = "") As Boolean

        ' Only WebException is caught. A malformed DataURL raises UriFormatException, which
        ' propagates to the caller.
        Try
            ' ==== Construct the complete Internet file name
            If Microsoft.VisualBasic.Right$(DataURL, 1) <> "/" Then DataURL = DataURL & "/"
            Dim RootURL As Uri = New Uri(DataURL)
            ' Uri resolution replaces the last path segment of a base that has no trailing slash.
            ' That is why the slash is added first: a base ending in "/data" would resolve "a.txt"
            ' next to "data" instead of inside it.
            Dim LocalFile As Uri = New Uri(RootURL, FileName)

            ' ==== Open and read the file from the Internet
            Dim wc As WebClient = New WebClient
            Dim Data As String = wc.DownloadString(LocalFile)

            ' === Save the Data
            Data = Replace(Data, vbCrLf, vbRs)
            Data = Replace(Data, vbCr, vbRs)
            Data = Replace(Data, vbLf, vbRs)
            Data = Replace(Data, vbRs, vbCr)
            FileText = Data

            ' ==== Successful
            Return True

        Catch WebExcp As WebException
            ErrMsg = "Error getting file from the FENVEVIK web site." & vbNewLine & vbNewLine _
                    & "URL = " & DataURL & FileName & vbNewLine & vbNewLine _
                    & WebExcp.Message

            Return False
        End Try

    End Function

    '************************************************************************************
    '  Get Time From String
    '  Purpose: Returns a time variable given that strTime can be one of the following formats:
    '******************************************************************************************************************
    Public Function GetTimeFromString(ByVal TimeString As String) As DateTime
        Dim StrTime As String
        Dim Intervals() As String
        Dim SplitDelay() As String
        Dim NIntervals As Short
        Dim nn As Short
        Dim TimeOut As DateTime

        ' === Case #1 -- The string contains a valid date/time string
        StrTime = TimeString
        ' Anything IsDate accepts under the current culture is returned as is, before any unit
        ' parsing.
        If IsDate(StrTime) Then
            Return CDate(StrTime)

            ' === Case #2 -- An empty string or the string "0"
        ElseIf Len(Trim(StrTime)) = 0 Then
            ' Empty, blank and "0" all give the OLE Automation zero date, which is also the base
            ' the intervals below are added to. Callers can treat that value as "no time".
            Return Date.FromOADate(0)
        ElseIf StrTime = "0" Then
            Return Date.FromOADate(0)

            ' === Case #3 -- A string containing multiple expressions like "1 year, 2 mon, 3 days, 4 hrs 5 mins, 6 secs"
        Else

            ' === Eliminate blanks and commas and rename all interval expressions into single-character codes
            StrTime = UCase(Replace(Replace(StrTime, " ", ""), ",", ""))
            ' A Count of 1 replaces only the first occurrence of each spelling. Option Compare
            ' Text makes the matches case-insensitive. The single letters compare binary, so they
            ' match only the upper-case text left over and not the codes already put in, and "Y"
            ' and "D" come after the words that hold them.
            StrTime = Replace(StrTime, "YEARS", ",yyyy|", 1, 1)
            StrTime = Replace(StrTime, "YEAR", ",yyyy|", 1, 1)
            StrTime = Replace(StrTime, "YR", ",yyyy|", 1, 1)
            StrTime = Replace(StrTime, "MONTHS", ",m|", 1, 1)
            StrTime = Replace(StrTime, "MONTH", ",m|", 1, 1)
            StrTime = Replace(StrTime, "MON", ",m|", 1, 1)
            StrTime = Replace(StrTime, "DAYS", ",d|", 1, 1)
            StrTime = Replace(StrTime, "DAY", ",d|", 1, 1)
            StrTime = Replace(StrTime, "Y", ",yyyy|", 1, 1, CompareMethod.Binary)
            StrTime = Replace(StrTime, "HOURS", ",h|", 1, 1)
            StrTime = Replace(StrTime, "HOUR", ",h|", 1, 1)
            StrTime = Replace(StrTime, "HRS", ",h|", 1, 1)
            StrTime = Replace(StrTime, "HR", ",h|", 1, 1)
            StrTime = Replace(StrTime, "H", ",h|", 1, 1, CompareMethod.Binary)
            StrTime = Replace(StrTime, "MINUTES", ",n|", 1, 1)
            StrTime = Replace(StrTime, "MINUTE", ",n|", 1, 1)
            StrTime = Replace(StrTime, "MINS", ",n|", 1, 1)
            StrTime = Replace(StrTime, "MIN", ",n|", 1, 1)
            StrTime = Replace(StrTime, "M", ",n|", 1, 1, CompareMethod.Binary)
            StrTime = Replace(StrTime, "SECONDS", ",s|", 1, 1)
            StrTime = Replace(StrTime, "SECOND", ",s|", 1, 1)
            StrTime = Replace(StrTime, "SECS", ",s|", 1, 1)
            StrTime = Replace(StrTime, "SEC", ",s|", 1, 1)
            StrTime = Replace(StrTime, "D", ",d|", 1, 1, CompareMethod.Binary)
            StrTime = Replace(StrTime, "S", ",s|", 1, 1, CompareMethod.Binary)

            ' === Eliminate trailing separators
            Do While Microsoft.VisualBasic.Right$(StrTime, 1) = "|"
                StrTime = Microsoft.VisualBasic.Left$(StrTime, Len(StrTime) - 1)
            Loop

            ' === Extract all the interval and the interval codes
            SplitDelay = Split(StrTime, "|")
            NIntervals = CShort(UBound(SplitDelay))

            ' == Loop thru all of the intervals
            TimeOut = Date.FromOADate(0)
            For nn = 0 To NIntervals
                ' After the replacements, each piece has the form "number,code". Index 0 is the
                ' amount and index 1 is the DateAdd interval code.
                Intervals = Split(SplitDelay(nn), ",")
                ' These are DateAdd interval codes: "yyyy" is years, "m" months, "d" days, "h"
                ' hours, "n" minutes and "s" seconds. "n" is used for minutes because "m" already
                ' means months. Val reads the leading number of the amount and gives 0 when there
                ' is none.
                TimeOut = DateAndTime.DateAdd(Intervals(1), Val(Intervals(0)), TimeOut)
            Next nn
        End If

        Return TimeOut

    End Function

    '*********************************************************************************************************************
    '  Hex Value
    '  Purpose: Returns the value of the parameter as read from the backup file.
    '  The ValueStr parameter can be in the following form:
    '              Decimal:      450
    '                            0.2833
    '                            1.134e-6
    '              Binary:       &B000101100010
    '                            &B00010110.00010110
    '              Octal:        &O00067532
    '                            &O00215476235
    '              Hexadecimal:  &H07EA00
    '                            &H07EA00.A1F5C720
    '*********************************************************************************************************************
    Public Function HexValue(ByVal ValueStr As String) As Short
        ' === If the string begins with &H then it's a hexadecimal value
        If UCase(Microsoft.VisualBasic.Left$(ValueStr, 2)) = "&H" Then
            ' CShort rounds to the nearest value, with ties going to even, and throws an
            ' OverflowException outside -32768 to 32767.
            Return CShort(Val(ValueStr))

        ElseIf UCase(Microsoft.VisualBasic.Right$(ValueStr, 1)) = "H" Then
            ' A trailing "H" suffix is also read as hexadecimal: "1FH" gives 31.
            Return CShort(Val("&h" & Microsoft.VisualBasic.Left$(ValueStr, Len(ValueStr) - 1)))

        Else
            Return CShort(Val(ValueStr))
        End If

    End Function

    '*********************************************************************************************************************
    '  Is String In List
    '  Purpose: Returns True if the string found in the list
    '*********************************************************************************************************************
    Public Function IsInList(ByVal strItem As String, ByVal strList As ArrayList) As Boolean
        ' ArrayList.Contains uses String.Equals, so this overload is case-sensitive. The array
        ' overload below compares with "=", which Option Compare Text makes case-insensitive.
        Return strList.Contains(strItem)
    End Function
    ''' <summary>
    ''' An empty strItems returns True.
    ''' </summary>
    Public Function IsInList(ByVal strItems As ArrayList, ByVal strList As ArrayList) As Boolean
        For Each Item As String In strItems
            If Not IsInList(Item, strList) Then Return False
        Next Item

        Return True
    End Function

    '*********************************************************************************************************************
    '  Is String In List
    '  Purpose: Returns True if the string found in the list
    '*********************************************************************************************************************
    Public Function IsInList(ByVal strItem As String, ByVal strList() As String) As Boolean
        For nn As Integer = 0 To strList.Length - 1
            If strItem = strList(nn) Then Return True
        Next nn

        Return False
    End Function
    Public Function IsInList(ByVal strItems() As String, ByVal strList() As String) As Boolean
        For nn As Integer = 0 To strItems.Length - 1
            If Not IsInList(strItems(nn), strList) Then Return False
        Next nn

        Return True
    End Function

    '*****************************************************************************************************************
    '  Is Known Color
    '  Purpose:  Returns TRUE if the specified string is a color name
    '***************************************************************************************************************** 
    Public Function IsKnownColor(ByVal strColor As String) As Boolean

        Dim colors As Array = [Enum].GetValues(GetType(System.Drawing.KnownColor))

        For i As Integer = 0 To colors.Length - 1
            ' Option Compare Text makes this case-insensitive, so "red" matches "Red".
            If strColor = colors(i).ToString() Then Return True
        Next i

        Return False
    End Function

    '*****************************************************************************************************************
    '  Is Lower Case
    '  Purpose:  Returns TRUE if the specified letter is a lower-case
    '***************************************************************************************************************** 
    Public Function IsLowerCase(ByRef xChar As String) As Boolean
        Dim CharCode As String

        CharCode = Microsoft.VisualBasic.Left$(xChar, 1)
        ' Ordinal comparison only covers ASCII a to z. Accented letters and an empty string give
        ' False.
        If (String.CompareOrdinal(CharCode, "a") >= 0) AndAlso (String.CompareOrdinal(CharCode, "z") <= 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    '*********************************************************************************************************************
    '  Is Open Form
    '  Purpose: Returns True if a correctly typed form is open
    '*********************************************************************************************************************
    Public Function IsOpenForm(ByVal strForm As String) As Boolean
        Dim xForm As Form

        ' ==== Loop thru all open forms
        For Each xForm In Application.OpenForms
            ' This matches the form's Name property, not its caption. The comparison is
            ' case-insensitive under Option Compare Text.
            If xForm.Name = strForm Then Return True
        Next
        Return False
    End Function

    '*********************************************************************************************************************
    '  Is True
    '  Purpose: Returns True if the string contains the words True or Yes, etc.
    '*********************************************************************************************************************
    Public Function IsTrue(ByRef Xstr As String) As Boolean

        ' === Is the selection a non-zero number ?
        If IsNumeric(Xstr) Then
            If Val(Xstr) = 0 Then
                Return False
            Else
                Return True
            End If
        End If

        ' === Is the selection True or Yes or On ?
        Select Case UCase(Xstr)
            Case "T" : Return True
            Case "TRUE" : Return True
            Case "Y" : Return True
            Case "YES" : Return True
            Case "ON" : Return True
            Case Else : Return False
        End Select

    End Function

    '*****************************************************************************************************************
    '  Is Upper Case
    '  Purpose:  Returns TRUE if the specified letter is a upper-case
    '***************************************************************************************************************** 
    Public Function IsUpperCase(ByRef xChar As String) As Boolean
        Dim CharCode As String

        CharCode = Microsoft.VisualBasic.Left$(xChar, 1)
        If (String.CompareOrdinal(CharCode, "A") >= 0) AndAlso (String.CompareOrdinal(CharCode, "Z") <= 0) Then
            Return True
        Else
            Return False
        End If
    End Function

    '*********************************************************************************************************************
    '  Is Valid Luhn Check
    '  Purpose:
    '       Checks if the digit string passes the Luhn check:
    '             Step 1. Moving right to left, double the value of every second digit.
    '             Step 2. Add the digits of any product greater than 9 to obtain a new number.
    '             Step 3. Add all of the digits from Step 2.
    '             Step 4. Add the sum of the digits in the odd number places from Step 3 to the sum of the even digits
    '             Step 5. If the sum in Step 4 is a multiple of 10, then the algorithm was satisfied and the number is valid.
    ' Arguments:
    '       strDigits (I) - [String] Digit string
    ' Returns:  [Boolean] Returns true if the String passes the algorithm, false if not
    '*********************************************************************************************************************
    Public Function IsValidLuhnCheck(ByVal strDigits As String) As Boolean
        Dim intDigit As Integer
        Dim intSum As Integer = 0
        Dim nDigits As Integer = strDigits.Length

        For i As Integer = 1 To nDigits
            ' i counts from the rightmost character, so every second digit counted from the right
            ' is doubled. Characters that are not digits count as 0 through Val.
            intDigit = CInt(Val(Microsoft.VisualBasic.Mid(strDigits, strDigits.Length - i + 1, 1)))
            If i Mod 2 = 0 Then
                intDigit *= 2
                ' A doubled digit is at most 18, so one pass of digit summing is enough: 18 gives
                ' 1 + 8 = 9.
                Do While intDigit.ToString.Length > 1
                    intDigit = GetSumOfDigits(intDigit)
                Loop
            End If
            intSum += intDigit
        Next

        ' === Get modulus 10
        Dim modulus As Integer = intSum Mod 10

        ' An empty string gives a sum of 0 and so passes the check.
        Return modulus = 0
    End Function

    '*****************************************************************************************************************
    '  Location From String
    '  Purpose:   Converts a location string to a point
    '***************************************************************************************************************** 
    Public Function LocationFromString(ByVal LocationStr As String) As Point
        Dim strSections() As String
        Dim SaveX As Boolean = False
        Dim SaveY As Boolean = False
        Dim nn As Integer
        Dim OutLocation As Point

        ' === Remove the "{" and "}" characters and split the remaining string in its components
        LocationStr = Replace(LocationStr, "{", "")
        LocationStr = Replace(LocationStr, "}", "")
        strSections = Split(LocationStr, ",")

        For nn = 0 To UBound(strSections)
            ' This expects the text Point.ToString produces, e.g. "{X=10,Y=-20}". Both X and Y
            ' must be present, or the result is (0,0).
            If strSections(nn) Like "X=*" Then
                strSections(nn) = Replace(strSections(nn), "X=", "", 1, 1)
                OutLocation.X = CInt(Val(strSections(nn)))
                SaveX = True
            ElseIf strSections(nn) Like "Y=*" Then
                strSections(nn) = Replace(strSections(nn), "Y=", "", 1, 1)
                OutLocation.Y = CInt(Val(strSections(nn)))
                SaveY = True
            Else
                ' no more parameters
            End If
        Next nn

        If Not (SaveX And SaveY) Then
            OutLocation.X = 0
            OutLocation.Y = 0
        End If

        Return OutLocation

    End Function

    '******************************************************************************************************************
    '  Mouse Is Over Control
    '  Purpose:   Returns TRUE if the mouse cursor is over the specified control
    '******************************************************************************************************************
    Public Function MouseIsOverControl(ByVal c As System.Windows.Forms.Control) As Boolean
        ' MousePosition is in screen coordinates. It is converted to the control's client
        ' coordinates before testing against ClientRectangle.
        Return c.ClientRectangle.Contains(c.PointToClient(Control.MousePosition))
    End Function

#End Region
#Region "Read File"
    '********************************************************************************************************************
    ' Read CSV File
    ' PURPOSE: Function will read the contents of a CSV file
    ' USAGE:  If Not ReadCSVfile(FileName, HeaderRow, DataRows [, ErrMsg]) then....
    '       FileName (I) - The full path name of the file to read
    '       HasHeaderRow (I) - Tru if the CSV file has a header row, False if not
    '       HeaderRow (O) - An array containing the header row
    '       DataRows (O) - A list of sub-arrays containing the data rows
    '       ErrMsg (O) - An optional error message returned if the function returns FALSE
    ' RETURNS: True if the file was successfully read, False if the file wasn't read.
    '********************************************************************************************************************
    Public Function ReadCSVfile(ByVal FileName As String _
                                , ByVal HasHeaderRow As Boolean _
                                , ByRef HeaderRow() As String _
                                , ByRef DataRows As List(Of String()) _
                                , Optional ByRef ErrMsg As String = "") As Boolean

        Try
            ' == Initialize result
            HeaderRow = {}

            ' == Create a comma-delimited parser
            Dim parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(FileName) With {
                .TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited
            }
            ' DataRows must already exist. Rows are appended to it and it is not cleared first.
            parser.SetDelimiters(New String() {","})

            ' ==  Loop thru all lines
            Dim IsHeader As Boolean = HasHeaderRow
            Do While Not parser.EndOfData
                Try
                    If IsHeader Then
                        HeaderRow = parser.ReadFields()
                        IsHeader = False
                    Else
                        DataRows.Add(parser.ReadFields())
                    End If

                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException

                End Try
            Loop
            parser.Close()

            Return True

        Catch ex As Exception
            ErrMsg = ex.Message

            Return False
        End Try

    End Function

    '******************************************************************************************************************
    '   Read Text File
    '   Purpose:  This function reads a disk text file and returns its contents as a text variable
    '   Usage:  bRetValue = ReadTextFile(FileName, FileText [, ErrMsg])
    '       FileName (I) - The full path name of the file to read
    '       FileText (O) - Return variable containing the file text
    '       ErrMsg (O) - Optional error message returned if the function returns "false"
    '   Returns: TRUE of the entire file was read and returned correctly, FALSE if there were any errors
    '  
    '******************************************************************************************************************
    Public Function ReadTextFile(ByVal FileName As String _
                                 , ByRef FileText As String _
                                 , Optional ByRef ErrMsg As String = "") As Boolean
        Dim mysr As StreamReader = Nothing

        Try
            ' === Check for file existence
            If File.Exists(FileName) Then
                ' StreamReader detects the encoding from a byte-order mark and uses UTF-8
                ' otherwise. FileText is left unchanged when the file is missing.
                mysr = New StreamReader(FileName)
                FileText = mysr.ReadToEnd()
                mysr.Close()
                ErrMsg = ""

                Return True
            Else
                ErrMsg = "File not found:  " & FileName

                Return False
            End If

        Catch Ex As Exception
            ErrMsg = Ex.Message
            If Not IsNothing(mysr) Then mysr.Close()

            Return False
        End Try

    End Function

    '******************************************************************************************************************
    '   Write Text File
    '   Purpose:  This function writes a text variable to a disk text file
    '   Usage:  bRetValue = WriteTextFile(FileName, FileText [, CreateDirectory] [, ErrMsg])
    '       FileName (I) - The full path name of the file to write
    '       FileText (I) - The text to be written
    '       CreateDirectory (I) - Optional. If True, the directory is created when it does not exist
    '       ErrMsg (O) - Optional error message returned if the function returns "false"
    '   Returns: TRUE if the file was written correctly, FALSE if there were any errors
    '  
    '******************************************************************************************************************
    Public Function WriteTextFile(ByVal FileName As String _
                                  , ByVal FileText As String _
                                  , Optional ByVal CreateDirectory As Boolean = False _
                                  , Optional ByRef ErrMsg As String = "") As Boolean
        Dim DirName As String
        Dim iSlash As Integer
        Dim mysw As StreamWriter = Nothing
        Dim Success As Boolean = True

        ' === Check for the directory
        iSlash = InStrRev(FileName, "\")
        ' FileName must contain a backslash. With none, iSlash is 0 and Left$ is given a length of
        ' -1, which raises an ArgumentException.
        DirName = Microsoft.VisualBasic.Left$(FileName, iSlash - 1)
        If Not Directory.Exists(DirName) Then
            If CreateDirectory Then
                Try
                    Directory.CreateDirectory(DirName)
                Catch Ex As Exception
                    ErrMsg = "Error creating directory:  " & Ex.Message
                    WriteTextFile = False
                    Success = False
                End Try
            Else
                ErrMsg = "Directory """ & DirName & """ cannot be found."
            End If
        End If

        ' === Write the file
        If Success Then
            Try
                ' StreamWriter replaces an existing file and writes UTF-8 without a byte-order
                ' mark.
                mysw = New StreamWriter(FileName)
                mysw.Write(FileText)
                mysw.Close()
                ErrMsg = ""
                Success = True
            Catch Ex As Exception
                ErrMsg = Ex.Message
                If Not IsNothing(mysw) Then mysw.Close()
                Success = False
            End Try
        End If

        Return Success

    End Function

#End Region ' Read File
#Region "Registry"

    '*******************************************************************************************************************
    '  Get Registry Key Value
    '  Purpose:  This function retrieves the value of the specifiedregistry keyand returns its value
    '  Usage:  bRetValue = GetRegistryKeyValue(RegKey, RegValue, KeyValue[, DefaultValue] [, ErrMsg])
    '  Arguments:
    '       KeyName (I) - The Registry key which contains the value being read
    '       ValueName (I) - The Registry value being read
    '       KeyValue (O) - Return variable containing the value currently in the registry for the specified key and string name
    '       DefaultValue (I, Optional) - The default value if the specified key does not exist in the registry (default = "<not found>")
    '       ErrMsg (O, Optional) - Optional error message returned if the function returns "false"
    ' Returns: TRUE of the entire file was read and returned correctly, FALSE if there were any errors
    '******************************************************************************************************************
    Public Function GetRegistryKeyValue(ByVal KeyName As String _
                          , ByVal ValueName As String _
                          , ByRef KeyValue As String _
                          , Optional ByRef DefaultValue As String = "<not found>" _
                          , Optional ByRef ErrMsg As String = "") As Boolean

        ' KeyName must begin with a registry root name such as HKEY_CURRENT_USER. Otherwise
        ' GetValue throws, and the Catch returns False with an empty KeyValue.
        Try
            ' === Read the value from the registry
            KeyValue = CStr(Registry.GetValue(KeyName, ValueName, DefaultValue))
            ' Registry.GetValue returns Nothing when the key itself does not exist, and returns
            ' DefaultValue when only the value name is missing. Both cases end up as DefaultValue
            ' here.
            If IsNothing(KeyValue) Then KeyValue = DefaultValue

            ' === If the value is not found, return the default
            If KeyValue = "<not found>" Then
                ErrMsg = "Key """ & KeyName & "\" & ValueName & """ not found."
                Return False
            Else
                ErrMsg = ""
                Return True
            End If

        Catch Ex As Exception
            KeyValue = ""
            ErrMsg = Ex.Message

            Return False
        End Try

    End Function

    '*******************************************************************************************************************
    '  Set Registry Key Value
    '  Purpose:  This function writes the specified value to the registry
    '  Usage:  bRetValue = SetRegistryKeyValue(KeyName, ValueName, KeyValue [, ErrMsg])
    '  Arguments:
    '       KeyName (I) - The Registry key which contains the value being written
    '       ValueName (I) - The Registry value being written
    '       KeyValue (I) - The value to be written
    '       ErrMsg (O, Optional) - Optional error message returned if the function returns "false"
    ' Returns: TRUE if the value was written correctly, FALSE if there were any errors
    '******************************************************************************************************************
    Public Function SetRegistryKeyValue(ByVal KeyName As String _
                          , ByVal ValueName As String _
                          , ByVal KeyValue As String _
                          , Optional ByRef ErrMsg As String = "") As Boolean

        Try
            ' === Write the value to the registry
            Registry.SetValue(KeyName, ValueName, KeyValue)

            Return True

        Catch Ex As Exception
            ErrMsg = Ex.Message

            Return False
        End Try

    End Function

#End Region ' Registry
#Region "Strings"

    '*********************************************************************************************************************
    '  String To Date
    '  Purpose:
    '      Converts a string into a date. If no valid date is found, a default date passed in the parameter list
    '      will be returned
    '*********************************************************************************************************************
    Public Function StringToDate(ByVal strDate As String _
                                , ByVal InvalidDate As Date) As Date

        ' === Attempt to convert the string into a date
        ' If no date is found, return the invalid date
        If IsDate(strDate) Then
            ' IsDate and CDate use the current culture, so the same text can give different dates
            ' under different cultures.
            Return CDate(strDate)
        Else
            Return InvalidDate
        End If

    End Function

    '****************************************************************************************************************
    '  String To Point
    '  Purpose:   This function converts the specified string into a point
    '****************************************************************************************************************
    Public Function StringToPoint(ByVal strPoint As String) As Point
        Dim OutPoint As Point
        Dim strX As String = ""
        Dim strY() As String
        Dim nn As Integer

        For nn = 1 To strPoint.Length
            ' Only digits, "-" and "," are kept, so "{X=10,Y=-20}" and "(10, -20)" both reduce to
            ' "10,-20". Only integer coordinates survive intact, because a decimal point is
            ' dropped and its digits run together.
            If (IsNumeric(Microsoft.VisualBasic.Mid(strPoint, nn, 1))) Or (Microsoft.VisualBasic.Mid(strPoint, nn, 1) = "-") _
            Or (Microsoft.VisualBasic.Mid(strPoint, nn, 1) = ",") Then strX = strX & Microsoft.VisualBasic.Mid(strPoint, nn, 1)
        Next nn

        ' === Extract the X and Y separately and assign them to the point
        strY = (Split(strX, ","))
        ' Anything other than exactly one comma after filtering gives (0,0).
        If strY.Length <> 2 Then
            ReDim strY(1)
            strY(0) = 0
            strY(1) = 0
        End If

        OutPoint = New Point(CInt(Val(strY(0))), CInt(Val(strY(1))))

        Return OutPoint

    End Function

    '*********************************************************************************************************************
    '  To Base N
    '  Purpose: Converts a string from base 10 to base N for N<37. Only postive numbers are accepted
    '     IN:  Base10 (String containing a base 10 number) and N (base to convert to)
    '     OUT:  numeric string in the form xxxxx where "*" are characters 0-9, A, B, C, D, E, F,...
    '*********************************************************************************************************************
    Public Function ToBaseN(ByRef Base10 As String, ByRef N As Short) As String
        Dim nn As Integer
        Dim ND As Short
        Dim StrD As String
        Dim RetStr As String
        RetStr = ""

        ' Both limits are inclusive. Bases 2 to 36 are accepted, which uses the digits 0-9 and the
        ' letters A-Z.
        If (N < 2) Or (N > 36) Then
            Return "<error>"
        ElseIf Val(Base10) < 0 Then
            Return "<error>"
        Else
            nn = CInt(Val(Base10))
            ' The loop runs only for values above 0, so "0" returns an empty string. Base 16 "255"
            ' gives "FF". CInt rounds fractional input first.
            Do While nn > 0
                ND = CShort(nn Mod N)
                Select Case ND
                    Case 0 To 9 : StrD = Chr(Asc("0") + ND)
                    Case Else : StrD = Chr(Asc("A") + ND - 10)
                End Select
                RetStr = StrD & RetStr
                nn = nn \ N
            Loop
            Return RetStr
        End If

    End Function


#End Region ' Strings
#Region "Utilities"
    '**********************************************************************************************************************
    '  TimeDelay
    '  Purpose:  Delay "dt" seconds (double precision allowed ie 2.151)
    '       IN:   dt (delay time in seconds --- can include fractions)
    '                    EventsOK (optional). If true, the "Application.DoEvents" is called within the wait loop
    '**********************************************************************************************************************
    Public Sub TimeDelay(ByRef dt As Single, Optional ByRef EventsOK As Boolean = True)
        Dim xDelayTime As TimeSpan
        Dim xEndTime As DateTime
        Dim xPriority As System.Threading.ThreadPriority = System.Threading.Thread.CurrentThread.Priority

        System.Threading.Thread.CurrentThread.Priority = System.Threading.ThreadPriority.Highest
        ' A TimeSpan tick is 100 ns, so seconds are multiplied by 10,000,000. 2.151 s gives
        ' 21,510,000 ticks.
        xDelayTime = New TimeSpan(CType(dt * 10000000.0, Long))
        xEndTime = Now() + xDelayTime
        Do While Now < xEndTime
            If EventsOK Then Application.DoEvents()
            ' The end time is checked every 10 ms, so the delay can overrun by about one sleep.
            ' With EventsOK, UI events, including re-entrant clicks, run during the wait.
            System.Threading.Thread.Sleep(10)
        Loop
        System.Threading.Thread.CurrentThread.Priority = xPriority
    End Sub

    '***********************************************************************************************************************
    '  SuspendProgram
    '  Purpose: Suspends program operation without windows events processing
    '  Arguments:
    '    SleepTime (I, ref) - Delay time in seconds required
    '***********************************************************************************************************************
    Public Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)
    Public Sub SuspendProgram(ByRef SleepTime As Double)
        ' SleepTime is in seconds. 1.5 becomes 1500 ms, and the thread processes no window
        ' messages during that time.
        Sleep(CInt(SleepTime * 1000))
    End Sub

    '*********************************************************************************************************************
    '  SetInvariantCulture
    '  Purpose: Sets the CultureInfo to the invariant culture
    '*********************************************************************************************************************
    Public Sub SetInvariantCulture()

        Dim MyCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture

        ' The DefaultThread values cover threads created after this call, and the two lines below
        ' cover the thread already running. Afterwards, DecimalSeparator returns ".".
        System.Globalization.CultureInfo.DefaultThreadCurrentCulture = MyCulture
        System.Globalization.CultureInfo.DefaultThreadCurrentUICulture = MyCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = MyCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = MyCulture

    End Sub

    '****************************************************************************************************************
    '  Window On Screen
    '  Purpose: Checks if the specified form is contained within the working area of one of the screens.
    '                  If the form is not completely contained within a screen, the form will be moved
    '                  to the nearest screen
    '****************************************************************************************************************
    Public Sub WindowOnScreen(ByRef frm As Form)
        Dim scr As Screen
        Dim TopLeft As Point
        Dim TopRight As Point
        Dim BotLeft As Point
        Dim BotRight As Point
        For Each scr In Screen.AllScreens
            ' A form that fits entirely inside any one working area is left where it is.
            If scr.WorkingArea.Contains(frm.Bounds) Then Return
        Next

        TopLeft = New Point(frm.Left, frm.Top)
        TopRight = New Point(frm.Right, frm.Top)
        BotLeft = New Point(frm.Left, frm.Bottom)
        BotRight = New Point(frm.Right, frm.Bottom)
        ' Only the first screen that contains any corner of the form is used.
        For Each scr In Screen.AllScreens
            If scr.WorkingArea.Contains(TopLeft) Or scr.WorkingArea.Contains(TopRight) _
              Or scr.WorkingArea.Contains(BotLeft) Or scr.WorkingArea.Contains(BotRight) Then
                ' Left and Top are clamped before Right and Bottom. A form larger than the working
                ' area therefore ends with its right and bottom edges aligned, and its left and
                ' top can fall outside.
                If frm.Left < scr.WorkingArea.Left Then frm.Left = scr.WorkingArea.Left
                If frm.Top < scr.WorkingArea.Top Then frm.Top = scr.WorkingArea.Top
                If frm.Right > scr.WorkingArea.Right Then frm.Left = scr.WorkingArea.Right - frm.Width
                If frm.Bottom > scr.WorkingArea.Bottom Then frm.Top = scr.WorkingArea.Bottom - frm.Height
                Return
            End If
        Next scr

        ' When no corner lies on any screen, the form goes to the origin of the virtual desktop.
        frm.Location = New Point(0, 0)
    End Sub

    '****************************************************************************************************************
    '  Window is on Screen
    '  Purpose: Checks if the specified form is contained within the working area of one of the screens.
    '  Usage:  frmWindowVisisble = WindowIsOnScreen(frmSection)
    '       Window (I) - The window used for this test
    '****************************************************************************************************************
    Public Function WindowIsOnScreen(ByRef frm As Form) As Boolean
        Dim frmBounds As Rectangle
        Dim ScreenBounds As Boolean
        Dim scr As Screen

        ' Initialization
        frmBounds = frm.Bounds
        ScreenBounds = False

        ' Look for one screen that fully contains the window
        For Each scr In Screen.AllScreens
            ' The whole window must lie inside a single working area. A window that spans two
            ' monitors returns False even if every part of it is visible.
            ScreenBounds = ScreenBounds Or scr.WorkingArea.Contains(frmBounds)
        Next scr

        ' Return result
        Return ScreenBounds

    End Function

#End Region ' Utilities



#Region "Validation"
    '****************************************************************************************************************
    ' ALMOST EQUALS
    ' PURPOSE:  Function that checks if two variables are equal within an specified number of counts. It supports:
    '         Byte, Integer, Long, Decimal, Double, Single
    ' USAGE:  If AlmostEquals(X1, X2, Y)
    '       X1 ....... First variable of type byte, integer, long, decimal, double or float to be tested
    '       X2 ....... Second variable of type byte, integer, long, decimal, double or float to be tested
    '       Delta .... Maximum difference allowed between X1 and X2 to be considered equal (same type as X1, X2)
    ' RETURNS:  True if X1 and X2 differ in "delta" or less
    '****************************************************************************************************************
    Public Function AlmostEquals(ByVal X1 As Byte, ByVal X2 As Byte, ByVal delta As Byte) As Boolean
        Return Math.Abs(CInt(X1) - CInt(X2)) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Decimal, ByVal X2 As Decimal, ByVal delta As Decimal) As Boolean
        ' Decimal subtraction is exact, so a difference equal to delta compares as equal.
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Double, ByVal X2 As Double, ByVal delta As Double) As Boolean
        ' The difference equal to delta counts as equal. A NaN on either side gives False. Binary
        ' rounding can push a boundary case just past delta: 1.05 - 1.0 exceeds 0.05.
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Integer, ByVal X2 As Integer, ByVal delta As Integer) As Boolean
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Long, ByVal X2 As Long, ByVal delta As Long) As Boolean
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As SByte, ByVal X2 As SByte, ByVal delta As SByte) As Boolean
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Short, ByVal X2 As Short, ByVal delta As Short) As Boolean
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As Single, ByVal X2 As Single, ByVal delta As Single) As Boolean
        Return Math.Abs(X1 - X2) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As UInteger, ByVal X2 As UInteger, ByVal delta As UInteger) As Boolean
        Return Math.Abs(CLng(X1) - CLng(X2)) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As ULong, ByVal X2 As ULong, ByVal delta As ULong) As Boolean
        Return Math.Abs(CDec(X1) - CDec(X2)) <= delta
    End Function

    Public Function AlmostEquals(ByVal X1 As UShort, ByVal X2 As UShort, ByVal delta As UShort) As Boolean
        Return Math.Abs(CInt(X1) - CInt(X2)) <= delta
    End Function

#End Region ' ALMOST EQUALS
#Region "New Methods"

    Public Function AppData() As String
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    End Function

    '************************************************************************************************************************************************
    '   Does application have focus?
    '************************************************************************************************************************************************
    Public Function AppHasFocus() As Boolean
        Dim h As IntPtr

        h = GetFocus()
        ' GetFocus only reports a window owned by the calling thread, so a value of 0 means none
        ' of this thread's windows has focus.
        Return h <> 0
    End Function

    '*****************************************************************************************************************
    '  Cancel Unload
    '  Purpose:
    '     -- If the user requested "AbortProgram", your program should eventually give him a chance to cancel the
    '           abort attempt using the following call:
    '     -- If there just was no chance to stop our program, it will immediately  terminate itself when user clicked "End
    '           Program", hence close files, write log entries, tell user the program has been terminated... even after
    '           a short message like "Program aborted by user.", your program already was dead the moment the user clicked
    '           "End Program". To give the user at least a last chance to cancel this "abort," call this function to check if the
    '           abort really should take place.
    '  Usage:
    '         AbortProgram = CancelUnload()
    '  In  AbortProgram (ref) set to True if the user somehow requested the program to be terminated; otherwise set to false
    ' Out  AbortProgram will be set to the correct value as explained above
    '*****************************************************************************************************************
    Public Function CancelUnload(ByRef AbortProgram As Boolean) As Boolean
        ' The parameter hides the module-level AbortProgram, so only the value passed in is read.
        ' === If Nothing is aborted, leave program
        ' With no abort pending, this returns False without asking. Otherwise it returns True only
        ' when the user answers No, meaning the exit is cancelled.
        If Not AbortProgram Then Return False

        ' === The user requested this action, so let's ask once again
        Return MsgBox("Are you sure you want to exit the program?", vbYesNo + vbCritical + vbQuestion, "Confirm Exit") = MsgBoxResult.No

    End Function

    '*******************************************************************************************************************
    '  Can open file
    '  Purpose:  Given a file, determine if it can be oipend with some program
    '  Usage:  RetCode = CanOPenFile(FileName)
    '  Arguments:
    '        strFile (I) - The full file name
    '        return=0 - No error
    '        return>0 - Some kind of error
    '******************************************************************************************************************
    Public Function CanOpenFile(ByVal strFile As String) As enumCanOpenFileReturnCodes
        Dim sb As StringBuilder
        Dim strDirectory As String = Nothing
        Dim lRetVal As Integer

        Try
            ' try to open the file
            If Not File.Exists(strFile) Then
                Return enumCanOpenFileReturnCodes.NotFound
            Else
                sb = New StringBuilder(255)

                ' Passing Nothing for the directory makes the call use the current directory.
                lRetVal = FindExecutable(strFile, strDirectory, sb)

                ' FindExecutable returns values under 32 as error codes. For example, 31 means no
                ' program is associated with the file type.
                If lRetVal < 32 Then
                    Return enumCanOpenFileReturnCodes.NoDefault
                Else
                    Return enumCanOpenFileReturnCodes.NoError
                End If
            End If
        Catch ex As Exception
            Return enumCanOpenFileReturnCodes.UnknownError
        End Try
    End Function

    '****************************************************************************************************************
    ' Center Form If Off Screen
    ' PURPOSE:  Centers the specified form in its working area if it is not fully contained in it
    ' USAGE:  bMoved = CenterFormIfOffScreen(Form1)
    '       frm  (I, ref)  ... Form to be checked
    ' RETURNS:  True if the form was moved
    '****************************************************************************************************************
    Public Function CenterFormIfOffScreen(ByRef frm As Form) As Boolean
        Dim FormBounds As Rectangle = frm.DesktopBounds
        ' Screen.GetWorkingArea(Rectangle) uses the screen that shares the largest area with the
        ' form.
        Dim WorkArea As Rectangle = Screen.GetWorkingArea(FormBounds)

        If Not WorkArea.Contains(FormBounds) Then
            ' With a 1920x1040 working area at 0,0 and an 800x600 form, Left = 560 and Top = 220.
            ' CInt rounds x.5 halves to the even integer.
            frm.Left = CInt(WorkArea.Left + (WorkArea.Width - frm.Width) / 2)
            frm.Top = CInt(WorkArea.Top + (WorkArea.Height - frm.Height) / 2)
            Return True
        Else
            Return False
        End If
    End Function

    '***************************************************************************************************************
    '  Check for process
    '  Purpose: Returns True if a process with the specified name is running
    '***************************************************************************************************************
    Public Function CheckForProcess(ByVal ProcessName As String) As Boolean
        Dim Processes() As System.Diagnostics.Process

        Try
            Processes = System.Diagnostics.Process.GetProcessesByName(ProcessName)
            ' GetProcessesByName returns an empty array when nothing matches. Reading element 0
            ' then throws, and the Catch turns that into False. The name is given without the
            ' ".exe" extension.
            Return Not IsNothing(Processes(0))
        Catch ex As Exception
            Return False
        End Try
    End Function

    '***************************************************************************************************************
    '  Display Document
    '  Purpose: Displays the specified file if it exists
    '***************************************************************************************************************
    Public Sub DisplayDocument(ByVal strFileName As String, ByVal strDescription As String)
        Dim strError As String
        Dim strErrorTitle As String

        Dim lRetVal As enumCanOpenFileReturnCodes

        lRetVal = CanOpenFile(strFileName)
        If lRetVal = enumCanOpenFileReturnCodes.NoError Then
            ' Process.Start with a document path opens it with the program associated with its
            ' file type.
            System.Diagnostics.Process.Start(strFileName)
        Else
            strError = ""
            Select Case lRetVal
                Case enumCanOpenFileReturnCodes.NoDefault
                    strError = "You must have Adobe Acrobat Reader or similar program installed in order to view the " & strDescription & "!"
                Case enumCanOpenFileReturnCodes.NotFound
                    strError = "Cannot find the " & strDescription & "!"
                Case enumCanOpenFileReturnCodes.UnknownError
                    strError = "An unknown error occurred while trying to view the " & strDescription & "!"
            End Select

            strErrorTitle = "Error Viewing the " & strDescription

            MsgBox(strError, MsgBoxStyle.Exclamation, strErrorTitle)

        End If

    End Sub

    '******************************************************************************************************************
    '  Download file
    '  Purpose:  Downloads a file from the internet
    '  Usage:  bRet = DownloadFile(QTHExe, "pscoll.zip", "pscoll-a.zip", ShowProgress:=True)
    '  In:  URL .............. URL for the file to be downloaded (without the file name)
    '  In:  FileName ......... Name of the file to be downloaded
    '  In:  SaveFileName ..... (optional) If specified, the current "file" in the destination directory is renamed "SaveFileName"
    '  In:  Overwrite ........ (optional) True (default) to overwrite existing file
    '  Out: Returns True if the file was successfully downloaded
    '******************************************************************************************************************
    Public Function DownloadFile(ByVal URL As String _
                                 , ByVal FileName As String _
                                 , Optional ByVal SaveFileName As String = "" _
                                 , Optional ByVal UserName As String = "" _
                                 , Optional ByVal Password As String = "" _
                                 , Optional ByVal ShowProgress As Boolean = False _
                                 , Optional ByVal Timeout As Integer = 5000 _
                                 , Optional ByVal Overwrite As Boolean = True _
                                 , Optional ByVal Attempts As Integer = 1 _
                                 , Optional ByRef ErrMsg As String = "") As Boolean

        Dim Cnt As Integer = 0
        Dim RetCode As Boolean = False
        Dim WasCanceled As Boolean = False

        Try
            ' === Check for an internet connection
            If Not My.Computer.Network.IsAvailable Then Throw New ApplicationException("No internet connection!")

            ' === Save the current file, if required
            If File.Exists(FileName) And Not String.IsNullOrEmpty(SaveFileName) Then
                If File.Exists(SaveFileName) Then File.Delete(SaveFileName)
                File.Move(FileName, SaveFileName)
            End If

            ' === Download the new file
            Cnt = 1
            ' The body runs before the test, so the download is always tried at least once. With
            ' Attempts = 3, Cnt goes 1, 2, 3, 4 and the loop stops after the third failure.
            Do
                Try
                    ' Timeout is in milliseconds. When ShowProgress is True, a progress dialog is
                    ' shown and the user can cancel from it.
                    My.Computer.Network.DownloadFile(URL, FileName, UserName, Password, ShowProgress, Timeout, Overwrite)
                    RetCode = True
                Catch ex As Exception
                    ErrMsg = ex.Message
                    ' A cancel is recognised only by the word "canceled" in the message. Option
                    ' Compare Text makes the Like case-insensitive. A cancel ends the retries at
                    ' once instead of asking again.
                    WasCanceled = ErrMsg Like "*canceled*"
                    RetCode = False
                End Try
                Cnt += 1
            Loop Until RetCode Or Cnt > Attempts Or WasCanceled

            ' === Check if new file exists
            If Not RetCode Or Not File.Exists(FileName) Then
                ' The old file is only restored when no new file exists. A failed download fails
                ' even when FileName is left from an earlier run.
                If File.Exists(SaveFileName) Then
                    File.Move(SaveFileName, FileName)
                    Throw New ApplicationException("Download failed -- Original file restored." & vbCrLf &
                                                   "Source:  " & URL & vbCrLf &
                                                   "Destination:  " & FileName)
                Else
                    Throw New ApplicationException("Download failed!" & vbCrLf &
                                                   "Source:  " & URL & vbCrLf &
                                                   "Destination:  " & FileName)

                End If
            Else
                Return True
            End If

        Catch ex As Exception
            ErrMsg = ex.Message

            Return False

        Finally
            ' This runs on every exit path. After a successful download it deletes the backup.
            ' After a restore, the backup has already been moved back, so nothing is deleted. With
            ' SaveFileName empty, File.Exists is False and nothing happens.
            If File.Exists(SaveFileName) Then File.Delete(SaveFileName)
        End Try
    End Function

    Public Function Frac(ByVal X As Single) As Single
        ' Fix truncates toward zero, so the result keeps the sign of X. Frac(-2.75) = -0.75.
        Return X - Fix(X)
    End Function
    Public Function Frac(ByVal X As Double) As Double
        Return X - Fix(X)
    End Function

    '*********************************************************************************************************************
    '  From Base N
    '  Purpose: Converts a string from base N to decimal for N<37
    '            IN: BaseN (numeric string), N (base to convert from)
    '            Out:  Text string containing the decimal number
    '*********************************************************************************************************************
    Public Function FromBaseN(ByVal BaseN As String _
                            , ByVal N As Short) As String
        Dim C As String
        Dim Ch As String
        Dim d As Short
        Dim DecValue As Integer
        Dim Result As String = "-1"
        Dim InListFlag As Boolean = False

        ' === Check if base N number is between 2 and 35, if not, return -1 as a decodification error
        If (N < 2) Or (N > 36) Then
            Result = "-1"

        Else
            ' === Initialize the conversion process
            C = BaseN
            DecValue = 0
            InListFlag = True

            ' === Do the decodificaiton
            Do While Len(C) > 0 And InListFlag
                ' === Get the next character and convert it to d
                Ch = Microsoft.VisualBasic.Left(C, 1)

                Select Case Ch
                    Case "0" To "9" : d = CShort(Val(Ch))
                    Case "A" To "Z" : d = CShort(Asc(UCase(Ch)) - Asc("A") + 10)
                    Case Else : d = N
                End Select

                ' ==== If the d value is larger than the base, generate an error
                If d > N - 1 Then
                    Result = "-1"
                    InListFlag = False
                Else
                    ' Each digit multiplies the total by N. Base 16 "FF" gives 15 and then 16 * 15
                    ' + 15 = 255. A value beyond Integer range raises an OverflowException here.
                    DecValue = N * DecValue + d
                    C = Mid(C, 2)
                    ' Str puts a leading space before non-negative numbers, which Trim removes.
                    ' 255 becomes "255".
                    Result = Trim(Str(DecValue))
                End If
            Loop
        End If

        Return Result

    End Function

    '*********************************************************************************************************************
    '  Get Active Window Title Text
    '  Purpose: Returns the title text of the foreground window
    '*********************************************************************************************************************
    Public Function GetActiveWindowTitleText() As String
        Dim ForegroundHandle As Integer = CInt(GetForegroundWindow())
        ' GetWindowText needs room for the terminating null, so the buffer is one larger than the
        ' title. For a 7-character title, 8 characters are allocated and the first 7 are kept.
        Dim TextLength As Integer = GetWindowTextLength(ForegroundHandle) + 1
        Dim TitleText As String = Space(TextLength)
        ' These are the ANSI entry points, so characters outside the system code page do not come
        ' back as typed.
        GetWindowText(CType(ForegroundHandle, IntPtr), TitleText, TextLength)

        TitleText = Microsoft.VisualBasic.Left(TitleText, TextLength - 1)
        Return TitleText
    End Function

    '****************************************************************************************************************
    ' Center Form
    ' PURPOSE:  Centers the specified form on screen
    ' USAGE:  CenterForm(Form1)
    '       Form  (I, ref)  ... Form to be centered
    '****************************************************************************************************************
    Public Sub CenterForm(ByRef frm As Form)
        Dim pTop As Integer
        Dim pLeft As Integer

        ' ==== Center the Form in the current monitor
        pLeft = CInt((Screen.PrimaryScreen.Bounds.Width - frm.Width) / 2)
        If pLeft < 0 Then pLeft = 0
        pTop = CInt((Screen.PrimaryScreen.Bounds.Height - frm.Height) / 2)
        If pTop < 0 Then pTop = 0
        frm.DesktopLocation = New Point(pLeft, pTop)

    End Sub

    '****************************************************************************************************************
    ' Center Form in Rectangle
    ' PURPOSE:  Centers the specified form in the provided rectangle
    ' USAGE:  CenterFormInRectangle(frmForm, r)
    '       f (I, ref)  ... Form to be centered
    '       r (I)  ... Rectangle in which the form will be centered
    '****************************************************************************************************************
    Public Sub CenterFormInRectangle(ByRef f As Form, ByVal r As Rectangle)

        ' There is no clamping here, so a form larger than r, or a rectangle near an edge, can
        ' place the form partly off screen.
        f.Left = CType(r.Left + (r.Width / 2) - (f.Width / 2), Integer)
        f.Top = CType(r.Top + (r.Height / 2) - (f.Height / 2), Integer)

    End Sub

    '***************************************************************************************************************
    '  Exit Program
    '  Purpose:  Closes all open forms, saves settings and exits the program
    '   Usage:  xExitProgram [, SaveSettings])
    '   Arguments:
    '       SaveSettings (optional) (I) - Indicates whether the user properties should be saved.
    '                       Default value is FALSE
    '***************************************************************************************************************
    Public Sub ExitProgram(Optional ByVal SaveSettings As Boolean = False)

        ' === Close all the open forms
        ExitInProgress = True
        ' Closing a form removes it from OpenForms, so index 0 moves on to the next open form.
        ' ExitInProgress is already True while their closing events run.
        Do While Application.OpenForms.Count > 0
            Application.OpenForms.Item(0).Close()
        Loop

        ' === Save settings, if requested
        If SaveSettings Then
        End If

        ' Terminate the program
        End

    End Sub

    '*****************************************************************************************************************
    '   Get Known Color Names
    '   Purpose:  Returns a list of known color names
    '*****************************************************************************************************************
    Public Sub GetKnownColorNames(ByRef lstColorNames As List(Of String))
        ' The list is cleared first and refilled in the declaration order of the KnownColor enum.
        lstColorNames.Clear()
        For Each K As KnownColor In [Enum].GetValues(GetType(KnownColor))
            lstColorNames.Add([Enum].GetName(GetType(KnownColor), K))
        Next K
    End Sub

    '*****************************************************************************************************************
    '   Log Exception
    '   Purpose:  Logs the specified exception in an output stream
    '*****************************************************************************************************************
    Public Sub LogException(ByVal ex As Exception, Optional ByVal DisplayError As Boolean = True)
        ' MyInfo must be set before this runs. DataPath is joined straight to "ErrorLog.txt", so
        ' it must end with a path separator. AppendAllText creates the log file the first time.
        Dim txt As String

        ' === Create the text to be appended to the log file
        txt = "***** " & MyInfo.Name & " v" & MyInfo.Version & " (" & MyInfo.ReleaseDate & ") -- " & Format(Now, "yyyy-MM-dd HH:mm:ss (zzz)") & " *****"
        ' The header length sets the width of the dash and star rules, so they line up under the
        ' header.
        Dim nn As Integer = txt.Length
        ' TargetSite is read without a check, so ex must be an exception that was actually thrown.
        ' One created with New and passed in directly has no TargetSite.
        txt &= vbCrLf _
                & StrDup(nn, "-") & vbCrLf _
                & "Source:  " & ex.Source & vbCrLf _
                & "Method:  " & ex.TargetSite.ToString() & vbCrLf _
                & "Type:  " & ex.GetType().ToString & vbCrLf _
                & vbCrLf _
                & "Message:  " & ex.Message & vbCrLf _
                & vbCrLf _
                & "StackTrace" & vbCrLf _
                & "----------" & vbCrLf _
                & ex.StackTrace & vbCrLf & vbCrLf _
                & StrDup(nn, "*") & vbCrLf & vbCrLf & vbCrLf

        ' ==== If the Data path does not exist, create it
        If Not Directory.Exists(MyInfo.DataPath) Then Directory.CreateDirectory(MyInfo.DataPath)

        ' ==== Append to the log file
        System.IO.File.AppendAllText(MyInfo.DataPath & "ErrorLog.txt", txt)

        ' ==== If specified, display the error message
        If DisplayError Then MsgBox(txt, vbInformation, "ERROR")

    End Sub

    '*********************************************************************************************************************
    '   Set Window Position
    '   Purpose:   Sets the window position to the specified point if possible
    '   Usage:   SetWindowPosition(pNewPosition, frmForm))
    '   Arguments:
    '       NewPosition (I) - The new position requested; the window is placed at the available position closest to it. 
    '************************************************************************************************************************
    Public Sub SetWindowPosition(ByVal NewPosition As Point, ByRef Window As Form)
        Dim R As Rectangle
        Dim pX As Integer
        Dim pY As Integer

        ' Get the Screen boundaries starting at this point
        Window.WindowState = FormWindowState.Normal
        ' This is the working area of the screen that contains NewPosition, or the nearest screen
        ' if no screen contains it.
        R = Screen.GetWorkingArea(NewPosition)

        ' Ensure that the entire form is contained on the screen
        pX = Min(NewPosition.X, R.Right - Window.Width)
        pY = Min(NewPosition.Y, R.Bottom - Window.Height)

        ' Ensure that the upper left corner is on the screen
        pX = Max(pX, R.Left)
        pY = Max(pY, R.Top)

        ' Save the new location
        Window.Location = New Point(pX, pY)

    End Sub

    '*********************************************************************************************************************
    '  Web File Exists
    '  Purpose: Returns True if the specified file exists on the web server
    '*********************************************************************************************************************
    Public Function WebFileExists(ByVal _url As String) As Boolean
        Dim request As WebRequest = WebRequest.Create(_url)
        ' A HEAD request asks only for the headers, so the file body is not downloaded.
        request.Method = "HEAD"

        Try
            ' GetResponse throws a WebException for error statuses such as 404. Those, and any
            ' non-HTTP URL that fails the cast, end in the Catch as False.
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                If response.StatusCode.ToString() = "OK" Then
                    Return True
                End If
            End Using

            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    '*********************************************************************************************************************
    '  Web Site Is Available
    '  Purpose: Returns True if the specified web site responds
    '*********************************************************************************************************************
    Public Function WebSiteIsAvailable(ByVal WebURL As String, Optional ByRef ErrMsg As String = "") As Boolean
        Try
            ' Only WebException is caught. A malformed URL raises UriFormatException, which
            ' reaches the caller. Error statuses such as 404 or 500 count as unavailable.
            Dim request As WebRequest = WebRequest.Create(WebURL)
            Dim response As WebResponse = request.GetResponse()
            response.Close()

            Return True

        Catch WebExcp As WebException
            ErrMsg = WebExcp.Message

            Return False
        End Try
    End Function

#End Region ' New Methods


End Module
