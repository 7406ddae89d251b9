Option Explicit On

Module basFileManager

    '================================================================================
    'Function name  : CommonDialogSaveFile
    'Function overview  : Display "save file dialog" as common dialog box of Windows,
    '                     and return input file path.
    'Return value : True     ==> Success
    '               False    ==> Error
    'Parameter
    '   (Input)
    '           Title       : Title of dialog box
    '           FilterStr   : Extention to be displayed on "Display Type"
    '           SaveFileMode: Initiai folder when dialog box is displayed
    '                         0==> No Initialization
    '                         1==> File path of Application
    '                         2==> File path of OpenFile when SaveFilePath is assigned.
    '                         3==> FileName of OpenFilePath is entried.
    '   (Output)
    '           SaveFilePath : Load File path (Full path include extention)
    '                          when return True
    '================================================================================
    Function CommonDialogSaveFile(ByVal Title As String, _
                                  ByVal FilterStr As String, _
                                  ByRef SaveFilePath As String, _
                                  ByVal SaveFileMode As Integer) As Boolean

        Dim SaveFileDlg As New SaveFileDialog
        Dim InitialFileName As String

        '
        'Initialize the fildg.
        '
        InitialFileName = FileOpenErrFix(SaveFilePath, "Temp.csv")
        ' The seed path is normalised first, so a bare folder or drive gains a file name:
        ' "C:\img\" becomes "C:\img\Temp.csv" and "C:" becomes "C:\Temp.csv". An empty or Nothing
        ' path stays empty.
        With SaveFileDlg
            '-----------------------------------------
            '  Set Initial directory
            '-----------------------------------------
            .Reset()
            ' Mode 2 starts in the folder of the seed path without its trailing "\", so
            ' "C:\img\a.png" opens in "C:\img". Mode 3 preselects the whole seed path as the file
            ' name instead. Any other value leaves the folder empty.
            If SaveFileMode = 0 Then
                .InitialDirectory = ""
            ElseIf SaveFileMode = 1 Then
                '
                'Set Application Path
                '
                .InitialDirectory = My.Application.Info.DirectoryPath
            ElseIf SaveFileMode = 2 Then
                '
                'Set Load File Path
                '
                .InitialDirectory = GetFilePathExceptForFileName(InitialFileName, 1)
            ElseIf SaveFileMode = 3 Then
                '
                'FileName is assigned.
                '
                .FileName = InitialFileName
            Else
                .InitialDirectory = ""
            End If
            '-------------------------------------------------
            '   Set Save File dialog box parameter
            '-------------------------------------------------
            On Error GoTo CommonDialogSaveFileError1
            ' Setting Filter raises an error when FilterStr is not made of "text|pattern" pairs.
            ' The handler below then returns False without showing the dialog.
            .Title = Title
            .CheckPathExists = True 'Show Error when Path is not existed
            .CheckFileExists = False
            .CreatePrompt = False
            ' The dialog itself asks before a file is overwritten. The deletion below relies on
            ' that confirmation.
            .OverwritePrompt = True 'Show Check msg when file already exist
            .ValidateNames = True
            .AddExtension = True
            .RestoreDirectory = False 'Save current directory not
            .Filter = FilterStr
            ' FilterIndex is 1-based, so the dialog opens on the second pair of FilterStr.
            .FilterIndex = 2 '"Set Display Type
            ' A cancelled dialog empties FileName, so that a seed name preset in mode 3 is neither
            ' returned nor deleted. Success is judged by FileName being non-empty.
            If .ShowDialog() <> DialogResult.OK Then .FileName = ""
            On Error GoTo 0
            '-------------------------------------------------
            '   Get Return value "OK" only
            '-------------------------------------------------
            If Len(.FileName) Then
                '-------------------------------------------------
                '   Save File name when successfully File "Save"
                '-------------------------------------------------
                SaveFilePath = .FileName
                '-------------------------------------------------
                '   Overwrite target file
                '-------------------------------------------------
                OverWriteFileDelete(SaveFilePath)
                ' Any existing file at the chosen path has been deleted by now, so the caller
                ' writes a new file. A failed delete is ignored.
                CommonDialogSaveFile = True
                Exit Function
            End If
        End With

' This is reached both by a filter error and by falling through with an empty file name.
' SaveFilePath then keeps the caller's value.
CommonDialogSaveFileError1:
        CommonDialogSaveFile = False
    End Function

    '================================================================================
    'Function name  : CommonDialogOpenFile
    'Function overview  : Display "open file dialog" as common dialog box of Windows,
    '                     and return input file path.
    'Return value : True     ==> Success
    '               False    ==> Error
    'Parameter
    '   (Input)
    '           Title       : Title of dialog box
    '           FilterStr   : Extention to be displayed on "Display Type"
    '           OpenFileMode: Initiai folder when dialog box is displayed
    '                         0==> No Initialization
    '                         1==> File path of Application
    '                         2==> File path of OpenFile when OpenFilePath is assigned.
    '                         3==> FileName of OpenFilePath is entried.
    '   (Output)
    '           OpenFilePath : Load File path (Full path include extention)
    '                          when return True
    '================================================================================
    Function CommonDialogOpenFile(ByVal Title As String, _
                                  ByVal FilterStr As String, _
                                  ByRef OpenFilePath As String, _
                                  ByVal OpenFileMode As Long) As Boolean

        Dim OpenFileDlg As New OpenFileDialog
        Dim InitialFileName As String

        '
        'Initialize the filedg.
        '
        InitialFileName = FileOpenErrFix(OpenFilePath, "Temp.csv")
        With OpenFileDlg
            .Reset()
            ' Mode 2 starts in the folder of the seed path, as in CommonDialogSaveFile. Values
            ' outside 0 to 3 leave the settings made by Reset.
            If OpenFileMode = 0 Then
                .InitialDirectory = ""
            ElseIf OpenFileMode = 1 Then
                .InitialDirectory = My.Application.Info.DirectoryPath
            ElseIf OpenFileMode = 2 Then
                .InitialDirectory = GetFilePathExceptForFileName(InitialFileName, 1)
            ElseIf OpenFileMode = 3 Then
                .FileName = InitialFileName
            End If
            '
            '   Get title of read
            '
            On Error GoTo CommonDialogOpenFileError1
            .Title = Title
            .CheckPathExists = True
            ' The dialog only accepts names of files that already exist, so a returned path points
            ' to an existing file.
            .CheckFileExists = True
            .Multiselect = False '//単一ファイルの選択のみ
            .ShowReadOnly = False '//[読み取り専用ファイルとして開く]チェックボックス
            .ReadOnlyChecked = False '//非表示[読み取り専用ファイルとして開く]チェックボックス
            .ValidateNames = True
            .AddExtension = True
            .RestoreDirectory = False
            .Filter = FilterStr
            ' FilterIndex is 1-based, so the dialog opens on the second pair of FilterStr.
            .FilterIndex = 2
            ' A cancelled dialog empties FileName, so that a seed name preset in mode 3 is not
            ' returned.
            If .ShowDialog() <> DialogResult.OK Then .FileName = ""
            '
            '   Set "open file" (Common dialog box)
            '
            On Error GoTo 0
            '
            '   Get Return value "OK" only
            '
            If Len(.FileName) Then
                ' OpenFilePath is changed only on success. On failure the caller's value is kept.
                OpenFilePath = .FileName
                CommonDialogOpenFile = True
                Exit Function
            End If
        End With

CommonDialogOpenFileError1:
        CommonDialogOpenFile = False
    End Function

    '================================================================================
    'Sub name : OverWriteFileDelete
    'Overview : Delete overwrite file
    '================================================================================
    Sub OverWriteFileDelete(ByVal DeleteFilePath As String)
        ' Errors are swallowed, so a missing, locked or undeletable file gives no signal. Callers
        ' cannot tell whether the delete happened.
        On Error Resume Next
        ' The attributes are cleared first because Kill raises an error on a read-only file.
        SetAttr(DeleteFilePath, FileAttribute.Normal)
        Kill(DeleteFilePath)
        On Error GoTo 0
    End Sub

    '================================================================================
    'Function name  : FileOpenTest
    'Function overview  : To judge file could be opened or not.
    'Return value : True     ==> Success
    '               False    ==> Error
    'Parameter
    '   (Input)
    '           OpenFilePath : filepath
    '=============================================================================
    Function FileOpenTest(ByVal OpenFilePath As String) As Boolean

        Dim TestFileNumber As Integer
        Dim TestInput As String

        On Error GoTo FileOpenTestError
        ' FreeFile picks an unused file number so that other files opened with VB file numbers are
        ' not disturbed.
        TestFileNumber = FreeFile()
        '
        'FileOpenTest by READ
        '
        FileOpen(TestFileNumber, _
                 OpenFilePath, _
                 OpenMode.Input, _
                 OpenAccess.Read)
        ' Reading one line proves read access. On an empty file LineInput raises an end-of-file
        ' error, so an empty file returns False.
        TestInput = LineInput(TestFileNumber)
        FileClose(TestFileNumber)

        FileOpenTest = True
        Exit Function

FileOpenTestError:
        ' A file that opened but could not be read is closed again.
        FileClose(TestFileNumber)
        FileOpenTest = False

    End Function

    '================================================================================
    'Function name  : GetFilePathExceptForFileName
    'Function overview: Get file path without existed file name
    '                   file path include file name
    'Parameter
    '   (Input)
    '         dopath  : Full path included Filename
    '         iMode   : 0  Full path included last "\"
    '                 : 1  Full path excluded last "\"
    '   (Output)
    '         retFilePath : Full path excluded "file name"
    '================================================================================
    Function GetFilePathExceptForFileName(ByVal dopath As String, ByVal iMode As Integer) As String
        Dim temp As String
        Dim i As Integer
        Dim length As Integer
        Dim conv_fpath As String
        Dim retFilePath As String

        conv_fpath = dopath
        length = conv_fpath.Length
        ' Empty input skips the scan and returns "".
        If length Then
            temp = Mid(conv_fpath, length, 1)
            ' A path that already ends in "\" or "/" is taken as a folder and kept whole.
            If temp = "\" Then
                GoTo next_2
            ElseIf temp = "/" Then
                GoTo next_2
            Else
                ' The scan runs right to left and keeps everything up to and including the last
                ' "\" or "/". With no separator the string is kept unchanged.
                For i = 0 To length - 1
                    temp = Mid(conv_fpath, length - i, 1)
                    If temp = "\" Then
                        conv_fpath = Mid(conv_fpath, 1, length - i)
                        Exit For
                    ElseIf temp = "/" Then
                        conv_fpath = Mid(conv_fpath, 1, length - i)
                        Exit For
                    End If
                Next i
            End If
        End If
next_2:
        '----------------------------------
        '   Create copy file path
        '----------------------------------
        If iMode = 0 Then
            retFilePath = conv_fpath
        Else
            length = conv_fpath.Length
            If length Then
                ' Mode 1 drops the final character whatever it is. "C:\img\a.png" gives "C:\img\"
                ' in mode 0 and "C:\img" in mode 1.
                conv_fpath = Mid(conv_fpath, 1, length - 1)
            End If
            retFilePath = conv_fpath
        End If

        GetFilePathExceptForFileName = retFilePath
    End Function

    '================================================================================
    'Function name  : MakeDirEnhanced
    'Function overview  : Create directory from file path.
    'Return value : 0     ==> Success
    '               <>0    ==> Error
    'Parameter
    '   (Input)
    '           CreatePath                      :   Create File Path
    '           bIncludeFileNameInCreatePath    :   TRUE==>File name is included in create path
    '                                               FALSE==>File name is not included in create path
    '================================================================================
    Function MakeDirEnhanced(ByVal CreatePath As String, _
                             Optional ByVal bIncludeFileNameInCreatePath As Boolean = False) As Integer

        Dim FullCreatePath As String

        ' With the flag set, "C:\out\a\b.png" becomes "C:\out\a\", so only the folder is created.
        If bIncludeFileNameInCreatePath = True Then
            '
            'Create path is included the file name. So the file name should be erase
            'before create path.
            '
            FullCreatePath = GetFilePathExceptForFileName(CreatePath, 0)
        Else
            FullCreatePath = CreatePath
        End If
        ' CreateDirectory builds every missing parent folder and does nothing when the folder
        ' exists. Errors such as an invalid path or missing rights are not caught here.
        My.Computer.FileSystem.CreateDirectory(FullCreatePath)

    End Function

    '================================================================================
    'Function name  : ExtensionCompare
    'Function overview  : Compare "Extention" of File
    'Return value       : True  ==> equal
    '                     False ==> Not equal
    'Parameter
    '   (Input)
    '           dopath    : Full path including extention
    '           extention : Extention to be compared
    '================================================================================
    Function ExtensionCompare(ByVal dopath As String, ByVal extension As String) As Boolean
        Dim length As Integer
        Dim temp As String
        Dim fileext As String
        Dim i As Integer

        ExtensionCompare = False

        ' Both sides are lowered so the comparison ignores case. The extension is expected without
        ' the dot, e.g. "jpg".
        dopath = StrConv(dopath, VbStrConv.Lowercase, 0)
        extension = StrConv(extension, VbStrConv.Lowercase, 0)

        length = dopath.Length
        ' The scan looks for the last "." in the whole path. For "C:\img\photo.JPG" (16 chars) the
        ' dot is found at i = 4, and fileext = Mid(path, 14, 3) = "jpg".
        For i = 1 To length
            temp = Mid(dopath, length - i + 1, 1)
            If temp = "." Then
                fileext = Mid(dopath, length - i + 2, i - 1)
                If fileext = extension Then
                    ExtensionCompare = True
                End If
                ' Setting i to length ends the loop after the Next step, so only the last dot is
                ' checked. With no dot the result stays False.
                i = length
            End If
        Next i

    End Function

    '================================================================================
    'Function name  : FileOpenErrFix
    '
    'Function overview  : To Fix the error when setting file path which is an
    '                     initial value in common dialog.
    '               [Initial Setting Error case]
    '               1) The file path which "\" is not added to the last is set
    '                  as a initial directory value.
    '               2) The file path which is only drive letter is set as a
    '                  initial directory value.
    '
    'Return value : File Path
    'Parameter
    '   (Input)
    '           sWorkPath : File path
    '           sDefaultFileName    : File name to be added to combination of
    '                                 sWorkPath and "\"
    '================================================================================
    Public Function FileOpenErrFix(ByVal sWorkPath As String, _
                                   Optional ByVal sDefaultFileName As String = "Temp.csv") As String
        Dim length As Integer
        Dim sBackStr As String
        Dim retfpath As String

        retfpath = ""

        ' For a String, "= Nothing" is also true for "", so both are handled alike and give "".
        If sWorkPath = Nothing Then
            sWorkPath = ""
        End If
        length = sWorkPath.Length
        If length Then
            sBackStr = Right(sWorkPath, 1)
            ' Only a trailing "\" or a bare drive such as "D:" gets the default name appended. Any
            ' other path, including one ending in "/", is returned unchanged.
            If sBackStr = "\" Then
                retfpath = sWorkPath + sDefaultFileName
            ElseIf sBackStr = ":" Then
                retfpath = sWorkPath + "\" + sDefaultFileName
            Else
                retfpath = sWorkPath
            End If
        End If

        FileOpenErrFix = retfpath
    End Function

    '================================================================================
    'Function name  : GetTempFolderPath
    'Function overview  : Get path of Temp folder
    '
    'Return value : path of Temp folder
    'Parameter
    '   (Input)
    '    none
    '================================================================================
    Function GetTempFolderPath() As String
        ' GetTempPath returns the folder with a trailing "\", so a file name can be appended
        ' directly.
        Return System.IO.Path.GetTempPath()
    End Function

    '================================================================================
    'Function name  : getPersonalDocumentFolderPath
    'Function overview  : Get path of Docment folder in User's profile
    '
    'Return value : path of docment folder
    'Parameter
    '   (Input)
    '    none
    '================================================================================
    Function GetPersonalDocumentFolderPath() As String
        ' Personal maps to the user's Documents folder. The returned path has no trailing "\".
        Return System.Environment.GetFolderPath( _
            System.Environment.SpecialFolder.Personal)
    End Function
End Module
