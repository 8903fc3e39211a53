Namespace My.Resources

    ''' <summary>
    ''' The project's string resources: the desktop.ini text that MOS.SetupDocumentRegistry writes
    ''' into each redirected folder, so Explorer shows it under its usual name and icon.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' Each property returns the whole desktop.ini text under one [.ShellClassInfo] section
        ''' header, and every line, the last included, ends with vbCrLf.
        ''' </summary>
        Friend ReadOnly Property DocumentsDesktop As String
            Get
                ' In LocalizedResourceName, the leading @ marks the value as a resource-string
                ' reference rather than literal text. %SystemRoot% is left unexpanded so the shell
                ' resolves it when it reads the file.
                Return "[.ShellClassInfo]" & vbCrLf &
                    "LocalizedResourceName=@%SystemRoot%\system32\shell32.dll,-21770" & vbCrLf &
                    "IconResource=%SystemRoot%\system32\imageres.dll,-112" & vbCrLf &
                    "IconFile=%SystemRoot%\system32\shell32.dll" & vbCrLf &
                    "IconIndex=-235" & vbCrLf
            End Get
        End Property

        ''' <summary>
        ''' Follows the DocumentsDesktop layout and adds an InfoTip line, which the shell shows as
        ''' the folder's tooltip.
        ''' </summary>
        Friend ReadOnly Property PicturesDesktop As String
            Get
                Return "[.ShellClassInfo]" & vbCrLf &
                    "LocalizedResourceName=@%SystemRoot%\system32\shell32.dll,-21779" & vbCrLf &
                    "InfoTip=@%SystemRoot%\system32\shell32.dll,-12688" & vbCrLf &
                    "IconResource=%SystemRoot%\system32\imageres.dll,-113" & vbCrLf &
                    "IconFile=%SystemRoot%\system32\shell32.dll" & vbCrLf &
                    "IconIndex=-236" & vbCrLf
            End Get
        End Property

        ''' <summary>
        ''' Has the same six keys in the same order as PicturesDesktop, each with its own resource
        ''' and icon indices.
        ''' </summary>
        Friend ReadOnly Property VideoDesktop As String
            Get
                Return "[.ShellClassInfo]" & vbCrLf &
                    "LocalizedResourceName=@%SystemRoot%\system32\shell32.dll,-21791" & vbCrLf &
                    "InfoTip=@%SystemRoot%\system32\shell32.dll,-12690" & vbCrLf &
                    "IconResource=%SystemRoot%\system32\imageres.dll,-189" & vbCrLf &
                    "IconFile=%SystemRoot%\system32\shell32.dll" & vbCrLf &
                    "IconIndex=-238" & vbCrLf
            End Get
        End Property

        ''' <summary>
        ''' Holds only two keys: there is no InfoTip, IconFile or IconIndex, and the name resource
        ''' comes from windows.storage.dll instead of shell32.dll.
        ''' </summary>
        Friend ReadOnly Property ThreeDObjectsDesktop As String
            Get
                Return "[.ShellClassInfo]" & vbCrLf &
                    "LocalizedResourceName=@%SystemRoot%\system32\windows.storage.dll,-21825" & vbCrLf &
                    "IconResource=%SystemRoot%\system32\imageres.dll,-198" & vbCrLf
            End Get
        End Property

    End Module

End Namespace
