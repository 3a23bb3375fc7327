' Shows message boxes, reads and writes clipboard text, and extracts archives through the
' 7-zip32.dll library, which is loaded at run time. Z7Melt creates a private SevenZip loader and
' calls Load to bind exports to delegates. It then builds an x command line and runs it through
' DoSevenZip, frees the module with Dispose, and returns the text the library wrote into the
' output buffer. The SevenZip instance owns the module handle, so its delegates are usable only
' between Load and Dispose.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text

Public Class toolVb


    ''' <summary>
    ''' An empty title, the default, selects the MessageBox.Show overload without a caption instead
    ''' of passing an empty caption.
    ''' </summary>
    Public Sub MsgBox(str As String, Optional title As String = "")
        If title = "" Then
            System.Windows.Forms.MessageBox.Show(str)
        Else
            System.Windows.Forms.MessageBox.Show(str, title)
        End If
    End Sub

    ''' <summary>
    ''' Reads and writes only the text format of the system clipboard; Windows Forms clipboard calls
    ''' need an STA thread.
    ''' </summary>
    Public Property Clipboard() As String
        Get
            Return System.Windows.Forms.Clipboard.GetText()
        End Get
        Set(value As String)
            System.Windows.Forms.Clipboard.SetText(value)
        End Set
    End Property


    ''' <summary>
    ''' Holds the module handle and one delegate field per bound export; each delegate stays Nothing
    ''' until Load finds the matching export by name.
    ''' </summary>
    Private Class SevenZip
        ''' <summary>
        ''' IntPtr.Zero until LoadLibrary succeeds; ConvDateTime and Dispose test it before doing
        ''' anything.
        ''' </summary>
        Private hModule As IntPtr

        ''' <summary>
        ''' アーカイブ圧縮のためのメソッドが格納されたDLLファイルをロードする
        ''' </summary>
        ''' <param name="lpDllName">DLLのファイル名を渡す</param>
        Private Declare Ansi Function LoadLibrary Lib "Kernel32.dll" (ByVal lpDllName As String) As IntPtr

        Private Declare Auto Function FreeLibrary Lib "Kernel32.dll" (
                                                    ByVal hModule As IntPtr
                                                            ) As Integer

        ''' <summary>
        ''' DLLから関数のアドレスを取得する
        ''' </summary>
        ''' <param name="hModule">LoadLibraryでロードしたモジュールポインタ</param>
        ''' <param name="lpProcName">取得する関数名</param>
        Private Declare Ansi Function GetProcAddress Lib "Kernel32.dll" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr

        ''' <summary>
        ''' FILETIME and SYSTEMTIME are classes, so passing them ByVal marshals a pointer, and the
        ''' In/Out attributes copy the filled fields back into ft and st.
        ''' </summary>
        Private Declare Ansi Function DosDateTimeToFileTime Lib "Kernel32.dll" (ByVal wFatDate As Short, ByVal wFatTime As Short, <[In], Out> ByVal lpFileTime As FILETIME) As Boolean
        Private Declare Ansi Function FileTimeToSystemTime Lib "Kernel32.dll" (<[In], Out> ByVal lpFileTime As FILETIME, <[In], Out> ByVal lpSystemTime As SYSTEMTIME) As Boolean

        ''' <summary>
        ''' The two 32-bit halves of the 64-bit file time, low part first to match the native
        ''' layout.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Class FILETIME
            Public dwLowDateTime As Integer
            Public dwHighDateTime As Integer
        End Class

        ''' <summary>
        ''' 仮想アーカイブファイルを開き、仮想ファイルハンドル(HANDLE)を返す
        ''' </summary>
        ''' <remarks>
        ''' #define SevenZipOpenArchive SevenZipOpenArchiveA
        ''' dwModeがSZ_MODE_CREATEの場合、szFileNameのパスの存在がチェックされない。
        ''' </remarks>
        Public Delegate Function SevenZipOpenArchive(ByVal hwnd As IntPtr,
                                                     <MarshalAs(UnmanagedType.LPStr), [In]> szFileName As String,
                                                     ByVal dwMode As Integer) As IntPtr
        Public OpenArchive As SevenZipOpenArchive

        Public Delegate Function SevenZipCloseArchive(harc As IntPtr) As Integer
        Public CloseArchive As SevenZipCloseArchive


        <StructLayout(LayoutKind.Sequential)>
        Public Class SYSTEMTIME
            Public wYear As Short
            Public wMonth As Short
            Public wDayOfWeek As Short
            Public wDay As Short
            Public wHour As Short
            Public wMinute As Short
            Public wSecond As Short
            Public wMilliseconds As Short
        End Class

        <StructLayout(LayoutKind.Sequential)>
        Public Class INDIVIDUALINFO
            Public dwOriginalSize As Integer
            Public dwCompressedSize As Integer
            Public dwCRC As Integer
            Public uFlag As Integer
            Public uOSType As Integer
            Public wRatio As Short
            Public wDate As Short
            Public wTime As Short
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=513)> Public szFileName As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=3)> Public dummy1 As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szAttribute As String
            <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)> Public szMode As String
        End Class


        ''' <summary>
        ''' アーカイブファイルの情報を取得する
        ''' </summary>
        ''' <remarks>
        ''' #define SevenZipFindFirst SevenZipFindFirstA
        ''' INDIVIDUALINFO構造体の情報が入る
        ''' </remarks>
        Public Delegate Function SevenZipFindFirst(ByVal harc As IntPtr,
                                                   <MarshalAs(UnmanagedType.LPStr), [In]> szWildName As String,
                                                   <[In], Out> lpSubInfo As INDIVIDUALINFO) As Integer
        Public FindFirst As SevenZipFindFirst

        Public Delegate Function SevenZipFindNext(ByVal harc As IntPtr,
                                                  <[In], Out> lpSubInfo As INDIVIDUALINFO) As Integer

        Public FindNext As SevenZipFindNext


        ''' <summary>
        ''' 7zipが動作されているかを取得する
        ''' </summary>
        Public Delegate Function SevenZipGetRunning() As Boolean
        Public GetRunning As SevenZipGetRunning


        ''' <summary>
        ''' 7-Zipの実行
        ''' </summary>
        Public Delegate Function SevenZipDoSevenZip(hwnd As IntPtr, <MarshalAs(UnmanagedType.LPStr), [In]> szCmdLine As String,
                                   <MarshalAs(UnmanagedType.LPStr), [In], Out> szOutput As StringBuilder,
                                   dwSize As Integer) As Integer

        Public DoSevenZip As SevenZipDoSevenZip
        ''' <summary>
        ''' Shared outputs of ConvDateTime, overwritten on each call, so read st right after
        ''' converting one entry.
        ''' </summary>
        Public ft As New FILETIME
        Public st As New SYSTEMTIME
        ''' <summary>
        ''' Returns False only when the library cannot be loaded. Each export is then looked up by
        ''' name, and an absent one leaves its delegate Nothing while Load still returns True. The
        ''' command entry point is exported as SevenZip and is bound to DoSevenZip.
        ''' </summary>
        Public Function Load() As Boolean
            hModule = LoadLibrary("7-zip32.dll")
            If hModule = IntPtr.Zero Then
                Return False
            End If
            Dim Ptr As IntPtr
            Ptr = GetProcAddress(hModule, "SevenZipOpenArchive")
            If Ptr <> IntPtr.Zero Then
                OpenArchive = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipOpenArchive)),
                                         SevenZip.SevenZipOpenArchive)
            End If
            Ptr = GetProcAddress(hModule, "SevenZipCloseArchive")
            If Ptr <> IntPtr.Zero Then
                CloseArchive = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipCloseArchive)),
                                          SevenZip.SevenZipCloseArchive)
            End If
            Ptr = GetProcAddress(hModule, "SevenZipFindFirst")
            If Ptr <> IntPtr.Zero Then
                FindFirst = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipFindFirst)),
                                       SevenZip.SevenZipFindFirst)
            End If
            Ptr = GetProcAddress(hModule, "SevenZipFindNext")
            If Ptr <> IntPtr.Zero Then
                FindNext = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipFindNext)),
                                      SevenZip.SevenZipFindNext)
            End If
            Ptr = GetProcAddress(hModule, "SevenZipGetRunning")
            If Ptr <> IntPtr.Zero Then
                GetRunning = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipGetRunning)),
                                        SevenZip.SevenZipGetRunning)
            End If
            Ptr = GetProcAddress(hModule, "SevenZip")
            If Ptr <> IntPtr.Zero Then
                DoSevenZip = DirectCast(Marshal.GetDelegateForFunctionPointer(Ptr, GetType(SevenZipDoSevenZip)),
                                        SevenZip.SevenZipDoSevenZip)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Converts the DOS date and time packed in target.wDate and target.wTime first into ft and
        ''' then into calendar fields in st. Nothing is returned, so callers read st. Before a
        ''' successful Load the method does nothing.
        ''' </summary>
        Public Sub ConvDateTime(target As INDIVIDUALINFO)
            If hModule = IntPtr.Zero Then
                Exit Sub
            End If

            DosDateTimeToFileTime(target.wDate, target.wTime, ft)
            FileTimeToSystemTime(ft, st)
        End Sub


        ''' <summary>
        ''' Frees the module only when Load obtained a handle; the delegates point into that module
        ''' and must not be called after this.
        ''' </summary>
        Public Sub Dispose()
            If hModule = IntPtr.Zero Then Exit Sub

            FreeLibrary(hModule)
        End Sub
    End Class

    ''' <summary>
    ''' Loads and frees the library on every call, so no state carries over between extractions.
    ''' Returns the library's output text, or a fixed message when the DLL cannot be loaded.
    ''' </summary>
    Public Function Z7Melt(zip As String, target As String) As String

        Dim SevenZip As New SevenZip()

        ' Its capacity, 500, is passed as dwSize, so the library is told how large the output
        ' buffer is.
        Dim buf As New StringBuilder(500)

        If SevenZip.Load = False Then
            Return "DLLをロードできません"
        End If

        ' Never assigned, so it stays IntPtr.Zero and no owner window is passed.
        Dim hwnd As IntPtr
        ' Both paths are quoted, so "a b.7z" and "C:\out" give "x "a b.7z" -o"C:\out"" and a space
        ' does not split a path.
        Dim szCmdLine As String = "x """ + zip + """ -o""" + target + """"

        ' The integer result is discarded, so the caller learns the outcome only from the text in
        ' buf.
        SevenZip.DoSevenZip(hwnd, szCmdLine, buf, buf.Capacity)

        ' buf is a managed StringBuilder, so its text stays readable after the module is freed.
        SevenZip.Dispose()

        Z7Melt = buf.ToString()
    End Function


End Class
