' Builds BLS request addresses without fetching anything. One method gives a v1 time-series URL
' for state and county employment and wages, and the other a CSV file URL under CSVRoot, which the
' BLS_CSV_ROOT environment variable can replace.
Imports System.Runtime.Serialization.Json

Namespace API.BLS
    Public Class Reader
        Private Const root As String = "http://api.bls.gov/publicAPI/v1/timeseries/data/"
        Private Shared ReadOnly CSVRoot As String = If(Environment.GetEnvironmentVariable("BLS_CSV_ROOT"), "http://www.bls.gov/cew/data/api/")
        ''' <summary>
        ''' After "EN" and S or U, the parts are joined with no separators, so each argument must
        ''' already be in its coded form.
        ''' </summary>
        Public Function GetStateAndCountyEmploymentandWages(ByVal SeasonalAdjustment As Boolean, ByVal areacode As String, ByVal datatype As String, ByVal size As String, ByVal ownership As String, ByVal industrycode As String)
            Dim URL As String = root & "EN"
            If SeasonalAdjustment = True Then
                URL = URL & "S"
            Else
                URL = URL & "U"
            End If
            URL = URL & areacode & datatype & size & ownership & industrycode
            Return URL
        End Function
        Public Function GetData(ByVal year As String, ByVal quarter As String, ByVal aggregationcode As String, ByVal aggregation As String) As String
            'Parameters: year -- Year,aggregationcode -- ie us/01001 for alabama, aggregation -- area/state/industry
            Dim url As String = CSVRoot & year & "/" & quarter.ToLower & "/" & aggregation.ToLower & "/" & aggregationcode & ".csv"



            Return url
        End Function
    End Class
End Namespace
