' Wraps native key/value database routines declared from one DLL, keeping one open handle in dbf
' and the last error number in eno. Callers either construct with a path and call Open, or call
' DBOpen directly; then they use Exists, Fetch, Store, Delete and the key walk, and finish with
' Close or DBClose. Keys and string values are converted to UTF-16 bytes before each native call.
' Native results come back as a datum (pointer plus size) and are copied into a managed byte array
' through vbfdb_bufcopy.
Option Explicit On

Friend Class vbfdb
    ''' <summary>
    ''' Zero means no database is open; every data method checks this first and shows a message box
    ''' instead of calling native code.
    ''' </summary>
    Private dbf As IntPtr = 0           'database file handle'
    Private dbpath As String
    Private pwd As String
    Private rwc As Integer
    ''' <summary>
    ''' Passed unchanged to every native open call, since nothing here assigns it again.
    ''' </summary>
    Private opt As Integer = 1
    ''' <summary>
    ''' Filled by the native open through its ByRef argument, set to -1 when closing with no open
    ''' handle, and read through ErrorNo.
    ''' </summary>
    Private eno As Integer

    Private Declare Function vbfdb_version Lib "fdba64.dll" () As Integer
    ''' <summary>
    ''' Native buffer pointer and its length in bytes; the managed copy is sized from dsize, so a
    ''' datum with dsize 6 fills a 6-byte array.
    ''' </summary>
    Private Structure datum
        Dim dptr As IntPtr
        Dim dsize As Integer
    End Structure
    Private Declare Function vbfdb_open Lib "fdba64.dll" (ByVal file As String, ByVal flags As Integer, ByVal mode As Integer, ByVal opt As Integer, ByVal fatal_func As IntPtr, ByRef error_no As Integer, ByVal pwd As String) As IntPtr
    ''' <summary>
    ''' Key arguments are passed as the first element of a byte array by reference, so the native
    ''' side gets the address of the whole array together with its length in klen.
    ''' </summary>
    Private Declare Function vbfdb_fetch Lib "fdba64.dll" (ByVal dbf As IntPtr, ByRef kptr As Byte, ByVal klen As Integer) As datum
    Private Declare Function vbfdb_fetch2 Lib "fdba64.dll" (ByVal dbf As IntPtr, ByRef [key] As datum) As datum
    Private Declare Function vbfdb_store Lib "fdba64.dll" (ByVal dbf As IntPtr, ByRef kptr As Byte, ByVal klen As Integer, ByRef vptr As Byte, ByVal vlen As Integer) As Integer
    Private Declare Function vbfdb_close Lib "fdba64.dll" (ByVal dbf As IntPtr) As Integer
    Private Declare Function vbfdb_delete Lib "fdba64.dll" (ByVal dbf As IntPtr, ByRef kptr As Byte, ByVal klen As Integer) As Integer
    Private Declare Function vbfdb_firstkey Lib "fdba64.dll" (ByVal dbf As IntPtr) As datum
    Private Declare Function vbfdb_nextkey Lib "fdba64.dll" (ByVal dbf As IntPtr) As datum
    Private Declare Sub vbfdb_sync Lib "fdba64.dll" (ByVal dbf As IntPtr)
    Private Declare Function vbfdb_exists Lib "fdba64.dll" (ByVal dbf As IntPtr, ByRef kptr As Byte, ByVal klen As Integer) As Integer
    Private Declare Function vbfdb_bufcopy Lib "fdba64.dll" (ByRef buf As Byte, ByRef src As datum) As Integer

    Friend Sub New()
    End Sub

    'Return true on success'
    'NOT Throw exception'
    Friend Function DBOpen(ByVal dbfile As String, ByVal read_write As Integer, Optional ByVal password As String = Nothing) As Boolean
        ' A read_write value outside 0 to 2 falls back to 0, so 5 becomes 0.
        dbpath = dbfile
        If (read_write >= 0) AndAlso (read_write <= 2) Then
            rwc = read_write
        Else
            rwc = 0
        End If
        pwd = password
        ' The open passes a fixed mode value, no fatal callback, and eno by reference; a zero
        ' handle means failure, with the reason in eno.
        dbf = vbfdb_open(dbpath, rwc, 666, opt, Nothing, eno, pwd)
        If dbf = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function DBClose() As Boolean
        If dbf = 0 Then
            eno = -1
            Return False
        Else
            vbfdb_close(dbf)
            ' Resetting the handle makes IsOpen return False, and a second close returns False
            ' with eno set to -1 instead of reusing the old handle.
            dbf = 0
            Return True
        End If
    End Function

    ''' <summary>
    ''' Stores the settings without opening anything; Open must run before any data call.
    ''' </summary>
    Friend Sub New(ByVal dbfile As String, ByVal read_write As Integer, Optional ByVal password As String = Nothing)
        dbpath = dbfile
        If (read_write >= 0) AndAlso (read_write <= 2) Then
            rwc = read_write
        Else
            rwc = 0
        End If
        pwd = password
    End Sub

    Friend Function IsOpen() As Boolean
        If dbf = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function Open() As Boolean
        dbf = vbfdb_open(dbpath, rwc, 666, opt, Nothing, eno, pwd)
        If dbf = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function Close() As Boolean
        If dbf = 0 Then
            eno = -1
            Return False
        Else
            vbfdb_close(dbf)
            dbf = 0
            Return True
        End If
    End Function

    Friend Function ErrorNo() As Integer
        Return eno
    End Function


    ' Fdb SubRoutines'

    Private Function str2byte(ByVal s As String) As Byte()
        ' In Visual Basic a string equals Nothing when it is empty too, so "" also yields Nothing
        ' rather than an empty array.
        If s = Nothing Then
            Return Nothing
        Else
            ' UTF-16 uses two bytes per character, so the key "ab" becomes 4 bytes.
            Return System.Text.Encoding.Unicode.GetBytes(s)
        End If
    End Function

    Private Function byte2str(ByRef b() As Byte) As String
        If b Is Nothing Then
            Return Nothing
        Else
            Return System.Text.Encoding.Unicode.GetString(b)
        End If
    End Function


    'Top-Level reading/writing subroutines

    'test key existence'
    Friend Function Exists(ByVal key As String) As Boolean
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return False
        End If
        ' A Nothing or empty key returns False without touching the database.
        If key = Nothing Then
            Return False
        End If
        Dim k() As Byte = str2byte(key)
        ' A nonzero native result means the key is present.
        If vbfdb_exists(dbf, k(0), k.GetLength(0)) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function


    'Delete data pair associated with "key"'
    Friend Function Delete(ByVal key As String) As Boolean
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return False
        End If
        If key = Nothing Then
            ' A missing key is treated as nothing to delete; the native delete result below is
            ' discarded, so an open database always reports True.
            Return True
        End If
        Dim k() As Byte = str2byte(key)
        vbfdb_delete(dbf, k(0), k.GetLength(0))
        Return True
    End Function


    Friend Function FetchString(ByVal key As String) As String
        Dim ret As datum
        If dbf = 0 Then
            MsgBox("Null db reference")
            ' Returns the text "False" when no database is open, unlike Nothing, which means a
            ' missing key.
            Return CStr(False)
        End If
        If key = Nothing Then
            Return Nothing
        End If
        Dim k() As Byte = str2byte(key)
        ret = vbfdb_fetch(dbf, k(0), k.GetLength(0))
        ' Only a non-null pointer with a positive size yields a string. A stored zero-length value
        ' therefore reads back as Nothing, just like a missing key.
        If (ret.dptr <> 0&) And (ret.dsize > 0) Then
            Dim dest(ret.dsize - 1) As Byte
            vbfdb_bufcopy(dest(0), ret)
            Return System.Text.Encoding.Unicode.GetString(dest)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' No return type is declared, so the result is an Object: a byte array, Nothing, or the
    ''' Boolean False when not open.
    ''' </summary>
    Friend Function Fetch(ByVal key As String)
        Dim ret As datum
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return False
        End If
        If key = Nothing Then
            Return Nothing
        End If
        Dim k() As Byte = str2byte(key)
        ret = vbfdb_fetch(dbf, k(0), k.GetLength(0))
        If (ret.dptr <> 0&) And (ret.dsize > 0) Then
            Dim dest(ret.dsize - 1) As Byte
            vbfdb_bufcopy(dest(0), ret)
            Return dest
        Else
            Return Nothing
        End If
    End Function


    'insert new data pair into db'
    Friend Function StoreString(ByVal key As String, ByVal val As String) As Integer
        ' Return codes: 0 when not open, -4 for a Nothing key, otherwise whatever the native store
        ' returns.
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return 0
        End If
        If key = Nothing Then
            Return -4
        End If
        Dim k() As Byte = str2byte(key)
        Dim v() As Byte = str2byte(val)
        If val = Nothing Then
            ' A Nothing or empty value is stored with length 0, using a zero byte only as the
            ' pointer target. FetchString later returns Nothing for it.
            Return vbfdb_store(dbf, k(0), k.GetLength(0), CType(0, System.Byte), 0)
        Else
            Return vbfdb_store(dbf, k(0), k.GetLength(0), v(0), v.GetLength(0))
        End If
    End Function


    Friend Function Store(ByVal key As String, ByRef val() As Byte) As Integer
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return 0
        End If
        If key = Nothing Then
            Return -4
        End If
        Dim k() As Byte = str2byte(key)
        ' Like StoreString, an empty or missing array is written as a zero-length value.
        If val Is Nothing OrElse val.Length = 0 Then
            Return vbfdb_store(dbf, k(0), k.GetLength(0), CType(0, System.Byte), 0)
        Else
            Return vbfdb_store(dbf, k(0), k.GetLength(0), val(0), val.GetLength(0))
        End If
    End Function


    Friend Function FirstKey() As String
        Dim ret As datum
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return CStr(False)
        End If
        ' Starts the native key cursor; NextKey continues from it, and both decode keys as UTF-16.
        ret = vbfdb_firstkey(dbf)
        If (ret.dptr <> 0&) And (ret.dsize > 0) Then
            Dim dest(ret.dsize - 1) As Byte
            vbfdb_bufcopy(dest(0), ret)
            Return System.Text.Encoding.Unicode.GetString(dest)
        Else
            Return Nothing
        End If
    End Function

    Friend Function NextKey() As String
        Dim ret As datum
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return CStr(False)
        End If
        ret = vbfdb_nextkey(dbf)
        ' A null pointer or zero size ends the walk by returning Nothing.
        If (ret.dptr <> 0) And (ret.dsize > 0) Then
            Dim dest(ret.dsize - 1) As Byte
            vbfdb_bufcopy(dest(0), ret)
            Return System.Text.Encoding.Unicode.GetString(dest)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The result is an Object: an ArrayList of key strings, or False when not open.
    ''' </summary>
    Friend Function Keys()
        If dbf = 0 Then
            MsgBox("Null db reference")
            Return False
        End If
        Dim key_list As New System.Collections.ArrayList

        Dim s As String = FirstKey()
        ' The loop collects keys from FirstKey, then NextKey, until one returns Nothing.
        While s <> Nothing
            key_list.Add(s)
            s = NextKey()
        End While
        Return key_list
    End Function

End Class 'vbfdb'
