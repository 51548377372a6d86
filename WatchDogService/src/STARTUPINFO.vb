Imports Microsoft.Win32

''' <summary>
''' Fields follow the Win32 STARTUPINFO order and types, so reordering or retyping them changes the
''' layout native code reads.
''' </summary>
Public Structure STARTUPINFO
    ''' <summary>
    ''' In the Win32 layout, cb holds the structure's size in bytes.
    ''' </summary>
    Dim cb As Int32
    Dim lpReserved As String
    Dim lpDesktop As String
    Dim lpTitle As String
    Dim dwX As Int32
    Dim dwY As Int32
    Dim dwXSize As Int32
    Dim dwYSize As Int32
    Dim dwXCountChars As Int32
    Dim dwYCountChars As Int32
    Dim dwFillAttribute As Int32
    ''' <summary>
    ''' Under Win32 rules, dwFlags selects which other fields, such as wShowWindow or the standard
    ''' handles, are honoured.
    ''' </summary>
    Dim dwFlags As Int32
    Dim wShowWindow As Int16
    Dim cbReserved2 As Int16
    Dim lpReserved2 As Int32
    Dim hStdInput As Int32
    Dim hStdOutput As Int32
    Dim hStdError As Int32
End Structure
