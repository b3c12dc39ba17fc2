Partial Public NotInheritable Class CRockey4ND
    ''' <summary>
    ''' The dongle's find commands; the file uses the other codes (3 open, 4 close, 5 read, 6 write,
    ''' 9 write ID, 10 read ID) as literals.
    ''' </summary>
    Private Enum KeyCommand As Short
        Find = 1
        FindNext = 2
    End Enum
End Class
