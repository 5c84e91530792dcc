' Reads branch and book data for CLS_BoletosBAL from responses deserialized into DataTables with
' Json.NET. GetSucursalAsync resolves a book name to its cve_bloq key, fetches that book's rows
' and copies the first row into a CLS_SurcursalInfo. GetBookIdConcentradorAsync resolves a name to
' the key alone. GetSucursalAsync turns every error into Nothing, while GetBookIdConcentradorAsync
' returns 0 for an unknown name and passes errors to its caller.
Imports eFacturaCore
Imports eFacturaWinForms
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.Procnasa.CFDILib
Imports LORVAVEX.Procnasa.CFDI
Imports LORVAVEX.Procnasa.CFDI.CFDv40
Imports System.Numerics
Imports Newtonsoft.Json

Namespace BusinessLayer



    Partial Public Class CLS_BoletosBAL
        Implements IBoletosInterfase

        ''' <summary>
        ''' Obtiene datos de sucursal
        ''' </summary>
        Public Async Function GetSucursalAsync(SucursalId As Integer) As Task(Of CLS_SurcursalInfo)
            Dim oEmisorOBJ As CLS_SurcursalInfo = Nothing
            Try


                ' The first matching row's cve_bloq then picks which book's rows are read on the
                ' next call.
                Dim response = Await BE.GetBooksAsync(String.Format("des_bloq = '{0}'", CLS_SucursalDAO.BookName))
                Dim DataTableBloq As DataTable = JsonConvert.DeserializeObject(Of DataTable)(response.ToString)
                ' If no book matched, Rows(0) throws and the Catch returns Nothing, so a missing
                ' book looks the same as an empty one.
                response = Await BE.GetBookRowsAsync(DataTableBloq.Rows(0).Item("cve_bloq"), "")
                Dim olinea As DataTable = JsonConvert.DeserializeObject(Of DataTable)(response.ToString)

                If olinea IsNot Nothing Then
                    If olinea.Rows.Count > 0 Then

                        ' Only the first row is mapped and any further rows are ignored; each text
                        ' column holding DBNull becomes an empty string.
                        With olinea.Rows(0)
                            oEmisorOBJ = New CLS_SurcursalInfo
                            ' num_doc is copied without a DBNull check, so a null key also ends in
                            ' the Catch and yields Nothing.
                            oEmisorOBJ.Id = .Item("num_doc")
                            oEmisorOBJ.Nombre = IIf(Not IsDBNull(.Item("Nombre")), .Item("Nombre"), "")
                            oEmisorOBJ.Rfc = IIf(Not IsDBNull(.Item("Rfc")), .Item("Rfc"), "")


                            oEmisorOBJ.Calle = IIf(Not IsDBNull(.Item("Calle")), .Item("Calle"), "")
                            oEmisorOBJ.NoExterior = IIf(Not IsDBNull(.Item("NoExterior")), .Item("NoExterior"), "")
                            oEmisorOBJ.NoInterior = IIf(Not IsDBNull(.Item("NoInterior")), .Item("NoInterior"), "")
                            oEmisorOBJ.Colonia = IIf(Not IsDBNull(.Item("Colonia")), .Item("Colonia"), "")
                            oEmisorOBJ.Referencia = IIf(Not IsDBNull(.Item("Referencia")), .Item("Referencia"), "")
                            oEmisorOBJ.Localidad = IIf(Not IsDBNull(.Item("Localidad")), .Item("Localidad"), "")
                            oEmisorOBJ.Municipio = IIf(Not IsDBNull(.Item("Municipio")), .Item("Municipio"), "")
                            oEmisorOBJ.Estado = IIf(Not IsDBNull(.Item("Estado")), .Item("Estado"), "")
                            oEmisorOBJ.Pais = IIf(Not IsDBNull(.Item("Pais")), .Item("Pais"), "")
                            oEmisorOBJ.CodigoPostal = IIf(Not IsDBNull(.Item("CodigoPostal")), .Item("CodigoPostal"), "")
                            oEmisorOBJ.Telefono = IIf(Not IsDBNull(.Item("Telefono")), .Item("Telefono"), "")

                            oEmisorOBJ.LugarExpedicion = IIf(Not IsDBNull(.Item("LugarExpedicion")), .Item("LugarExpedicion"), "")
                            oEmisorOBJ.ZonaHoraria = IIf(Not IsDBNull(.Item("ZonaHoraria")), .Item("ZonaHoraria"), "")
                        End With

                    End If
                End If


            Catch ex As Exception
                Return Nothing
            End Try
            Return oEmisorOBJ
        End Function

        Public Async Function GetBookIdConcentradorAsync(BookName As String) As Task(Of Decimal)
            Try


                ' Single quotes are doubled so the name stays inside the quoted literal, for
                ' example O'Brien becomes des_bloq = 'O''Brien'.
                Dim response = Await BE.GetBooksAsync(String.Format("des_bloq = '{0}'", Replace(BookName, "'", "''")))
                Dim DataTableBloq As DataTable = JsonConvert.DeserializeObject(Of DataTable)(response.ToString)
                If DataTableBloq.Rows.Count > 0 Then
                    ' The key is read through its text form, so any value Convert.ToDecimal can
                    ' parse is accepted.
                    Return Convert.ToDecimal(DataTableBloq.Rows(0).Item("cve_bloq").ToString)
                Else
                    ' Zero marks a name with no matching book.
                    Return 0
                End If


            Catch ex As Exception
                ' A failed call goes to the caller, so it is not taken for a missing book.
                Throw
            End Try
        End Function


    End Class

End Namespace
