' Plain per-structure attribute record with public fields and no logic; NSI_Structures reads one
' per feature through NSI_Structure.properties to build point locations and shapefile attribute
' tables.
Namespace API.NSI
    Public Class NSI_Properties
        Public fd_id As Double
        ''' <summary>
        ''' x and y become each point's coordinates and are read as EPSG 4326 before any
        ''' reprojection.
        ''' </summary>
        Public x As Double
        Public y As Double
        Public cb_id As String
        Public fd_name As String
        Public st_dmgfun As String
        Public st_damcat As String
        Public constr_type As String
        Public val_struct As Double
        Public val_cont As Double
        Public val_car As Double
        Public pop_2am_u65 As Integer
        Public pop_2pm_u65 As Integer
        Public pop_5pm_u65 As Integer
        Public pop_2am_o65 As Integer
        Public pop_2pm_o65 As Integer
        Public pop_5pm_o65 As Integer
        Public num_stories As Integer
        Public num_cars As Double
        ''' <summary>
        ''' Only the FDA table uses this, as Yr_Built.
        ''' </summary>
        Public med_yr_blt As Integer
    End Class
End Namespace
