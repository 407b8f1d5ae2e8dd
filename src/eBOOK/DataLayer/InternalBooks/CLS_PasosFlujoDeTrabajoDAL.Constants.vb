Namespace eBOOK.DataLayer.InternalBooks
    ''' <summary>
    ''' Columns and books of the workflow steps and of the signer groups, users and groups their
    ''' queries join.
    ''' </summary>
    Partial Public Class CLS_PasosFlujoDeTrabajoDAL

        ' Columns of the steps table (book iPasosFlujoDeTrabajo).
        Public Const COL_Id As String = "Id"
        Public Const COL_IdCiclo As String = EntityObjects.InternalBooks.CLS_PasosFlujoDeTrabajoInfo.COL_IdCiclo
        Public Const COL_ClavePaso As String = "ClavePaso"
        Public Const COL_Nombre As String = "Nombre"
        Public Const COL_Descripcion As String = "Descripcion"
        Public Const COL_OrdenPaso As String = "OrdenDelPaso"
        Public Const COL_PermiteImportarDocto As String = "PermiteImportarDocto"
        Public Const COL_DigitalizaParaFirmarDocto As String = "DigitalizaParaFirmar"
        Public Const COL_ReglasPaso As String = "ReglasPaso"

        ' Columns of the groups, group users and users tables.
        Public Const COL_IdGrupo As String = "IdGrupo"
        Public Const COL_IdUsuario As String = "IdUsuario"
        Public Const COL_Iniciales As String = "Iniciales"
        Public Const COL_CicloId As String = "CicloId"

        ''' <summary>Book of the groups of a cycle (Id, CicloId, ClavePaso, Nombre).</summary>
        Public Const ModGrupos As String = "iGrupos"
        ''' <summary>Book of the users of each group (IdGrupo, IdUsuario).</summary>
        Public Const ModGruposUsuarios As String = "iGruposUsuarios"
        ''' <summary>Table of the users (Id, Iniciales).</summary>
        Public Const TBL_Usuarios As String = "Usuarios"

        ''' <summary>Books of the signature modules.</summary>
        Public NotInheritable Class ModPModuleBase
            ''' <summary>Book of the signer groups (Id, CicloId, PasoFlujoTrabajo, Firmante).</summary>
            Public Const GrupoFirmantes As String = "iGruposFirmantes"
        End Class

    End Class
End Namespace
