Namespace eBOOK.DataLayer.Replicate
    ''' <summary>Columns of the client book (eClient, table BOOK$eClient; DefaultBooks.CLS_ClientDAL).</summary>
    Public NotInheritable Class ClientFieldName
        ''' <summary>
        ''' The client's own table uses lowercase Spanish column names. Its key is cli_id, unlike
        ''' the shared document-number column Id in EntityName.
        ''' </summary>
        Public Const Id As String = "cli_id"
        Public Const Code As String = "cli_clave"
        Public Const RFC As String = "rfc"
        ''' <summary>
        ''' Name and LegalName give the same column, razon_social. Reading either returns the same
        ''' value, and setting both in one row writes one field twice.
        ''' </summary>
        Public Const Name As String = "razon_social"
        Public Const LegalName As String = "razon_social"
        Public Const CommercialName As String = "nombre_comercial"
        Public Const Street As String = "calle"
        Public Const ZipCode As String = "codigo_postal"
        Public Const Neighborhood As String = "colonia"
        Public Const CoreBusinessId As String = "giro_id"
        Public Const Email As String = "email"
        Public Const StateName As String = "estado"
        Public Const ExecutiveId As String = "ejecutivo"
        Public Const EmpresaPadre As String = "empr_padre"
        Public Const StateId As String = "estado_id"
        Public Const IsActive As String = "activo"
        ''' <summary>
        ''' City maps to localidad and State maps to municipio, while StateName is estado and
        ''' StateId is estado_id. When mapping a field, go by these values, not by the constant
        ''' names.
        ''' </summary>
        Public Const City As String = "localidad"
        Public Const MarketSegmentId As String = "segmento_id"
        Public Const State As String = "municipio"
        Public Const NoExt As String = "no_exterior"
        Public Const NoInt As String = "no_interior"
        Public Const Country As String = "pais"
        Public Const Reference As String = "referencia"
        Public Const RFCType As String = "rfc_tipo"
        Public Const StatusId As String = "status_id"
        Public Const Web As String = "web"

        ''' <summary>
        ''' The private constructor leaves only the shared constants: no instance can be created,
        ''' and each value is read through the class name.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class

    ''' <summary>The client's status column, as the settings name it.</summary>
    Public NotInheritable Class GeneralConfigFieldName
        ''' <summary>
        ''' This is defined from ClientFieldName.StatusId, so both read status_id, and a change to
        ''' the client column carries over here.
        ''' </summary>
        Public Const StatusId As String = ClientFieldName.StatusId

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Columns the client book shares with the books joined to it: Id is every book's key (the
    ''' document number), ClientId a contact's client, CampainId an event's campaign.
    ''' </summary>
    Public NotInheritable Class EntityName
        ''' <summary>
        ''' Id, ClientId, CampainId and TagId are the shared join columns. The rest repeat
        ''' ClientFieldName values, so for example EntityName.Code and ClientFieldName.Code both
        ''' give cli_clave.
        ''' </summary>
        Public Const Id As String = "Id"
        Public Const ClientId As String = "ClientId"
        Public Const CampainId As String = "CampainId"
        Public Const TagId As String = "TagId"
        Public Const Code As String = ClientFieldName.Code
        Public Const RFC As String = ClientFieldName.RFC
        Public Const CommercialName As String = ClientFieldName.CommercialName
        Public Const CoreBusinessId As String = ClientFieldName.CoreBusinessId
        Public Const ExecutiveId As String = ClientFieldName.ExecutiveId
        Public Const MarketSegmentId As String = ClientFieldName.MarketSegmentId
        Public Const StatusId As String = ClientFieldName.StatusId
        Public Const StateId As String = ClientFieldName.StateId
        Public Const IsActive As String = ClientFieldName.IsActive
        Public Const EmpresaPadre As String = ClientFieldName.EmpresaPadre

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Column of the team member in the client team report.</summary>
    Public NotInheritable Class ClientTeamReportFieldsName
        Public Const Employee_Id As String = "Employee_Id"

        Private Sub New()
        End Sub
    End Class

    ''' <summary>Books the client searches and reports join (keys for CLS_MAESTRA.GetHeaderTableName).</summary>
    Public NotInheritable Class ContactDAL
        ''' <summary>
        ''' The value comes from DefaultBooks.None.Contact, which must be a String constant for this
        ''' Const to compile. StatusDAL and CountryDAL below are built the same way.
        ''' </summary>
        Public Const BookName As String = DefaultBooks.None.Contact
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class StatusDAL
        Public Const BookName As String = DefaultBooks.None.Status
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class CountryDAL
        Public Const BookName As String = DefaultBooks.Country.BookName
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class CoreBusinessDAL
        ''' <summary>
        ''' From here down the book names are literals, so renaming one of these books means
        ''' changing its string here.
        ''' </summary>
        Public Const BookName As String = "eLineaNegocio"
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class TeamDAL
        Public Const BookName As String = "eEjecutivoCuenta"
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class MarketSegmentDAL
        Public Const BookName As String = "eRamoNegocio"
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class EventDAL
        Public Const BookName As String = "eEvent"
        Private Sub New()
        End Sub
    End Class

    Public NotInheritable Class GuestAccountDAL
        Public Const BookName As String = "eGuestAccount"
        Private Sub New()
        End Sub
    End Class
End Namespace
