Namespace API.BLS.Codes
    ''' <summary>
    ''' The ownership codes of the area CSV's ownership column, valued by their numbers. AREA uses
    ''' the number as its slot index and the name as the column title.
    ''' </summary>
    Public Enum OwnershipEnum As Byte
        TotalCovered = 0
        FederalGovernment = 1
        StateGovernment = 2
        LocalGovernment = 3
        InternationalGovernment = 4
        [Private] = 5
        TotalGovernment = 8
        TotalUICovered = 9
    End Enum
End Namespace
