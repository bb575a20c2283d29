''' <summary>
''' Declares the kernel32 LoadLibraryA entry point for loading a native library by name.
''' </summary>
Module Win32
    ''' <summary>
    ''' Ansi marshals the path as ANSI text; a zero result means loading failed.
    ''' </summary>
    Public Declare Ansi Function api_LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As Integer
End Module
