Namespace DSS
    ''' <summary>
    ''' The base of every record that DSSReader.GetDSSRecord returns: PairedData, TSR or TSI.
    ''' Callers test the returned object's type to know which kind of record they have.
    ''' </summary>
    Public MustInherit Class DSSObject
        Protected Sub New()
        End Sub
    End Class
End Namespace
