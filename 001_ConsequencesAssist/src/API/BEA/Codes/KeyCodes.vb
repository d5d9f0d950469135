Namespace API.BEA.Codes
    ''' <summary>
    ''' The BEA datasets the Reader asks for; the name is sent as the request's datasetname.
    ''' </summary>
    Public Enum DataSetName
        RegionalData
        NIPA
    End Enum

    ''' <summary>
    ''' Regional key codes of the BEA service; the member name is sent as the request's KeyCode and
    ''' matched against the KeyCode attribute of the service's ParamValue elements.
    ''' </summary>
    Public Enum KeyCodes
        ''' <summary>Per capita personal income, counties.</summary>
        PCPI_CI
        ''' <summary>Total personal income, counties.</summary>
        TPI_CI
        ''' <summary>Per capita personal income, states.</summary>
        PCPI_SI
        ''' <summary>Total personal income, states.</summary>
        TPI_SI
    End Enum
End Namespace
