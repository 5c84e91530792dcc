' Builds and posts a CREATEROW request from an operation (Prefactura), using reflection to turn
' its properties into typed fields. The header's properties are read first, then its Receptor's.
' Both go into one header field list. Each Detalle line then gets its own field list. Every
' non-empty value is tagged by its CLR type as TEXTO, NUMERO, FECHA or SINO. The request is
' serialized to JSON, logged and sent through BE.CreateRowAsync, and SaveAsync reports success as
' a positive result.
Imports LORVAVEX.MINETRA.Satelites.Facturak
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.EntityDataObject
Imports LORVAVEX.MINETRA.Satelites.Garberex.BackEnd.EntityObjects
Imports System.Text.Json

Namespace BusinessLayer
    Partial Public Class CLS_BoletosBAL
        Implements IBoletosInterfase

        ''' <summary>
        ''' Returns False when anything escapes the per-property handlers, such as a missing
        ''' Receptor or Detalle, a serialization error or a failed call. It returns True only when
        ''' CreateRowAsync yields a value above zero.
        ''' </summary>
        Public Async Function SaveAsync(Serie As CLS_SerieInfo, Prefactura As CLS_OperacionInfo) As Task(Of Boolean)
            Dim createRow_ As New CLS_CreateRow.CreateRow()
            Dim booking_ As New CLS_CreateRow.Bookrowinfo()

            Dim fields As New List(Of CLS_CreateRow.Fields)
            Dim details As New List(Of CLS_CreateRow.Details)

            Try
                Dim ValorDato As String = ""
                Dim ValorDato_ As String = ""
                ' Each property has its own Try. A Nothing value throws at ToString, and a failed
                ' conversion also throws. Either way that property is silently skipped and the
                ' loop continues.
                For Each prop As Reflection.PropertyInfo In Prefactura.GetType.GetProperties()
                    Try
                        ValorDato = prop.GetValue(Prefactura, Nothing).ToString
                        If ValorDato <> "" Then
                            ValorDato_ = FieldName_Enc(prop.Name.ToLower)
                            ' The check uses the mapped name, not the property name. Any property
                            ' that FieldName_Enc maps to "invoicedate" never becomes a header
                            ' field.
                            If ValorDato_ = "invoicedate" Then
                                Continue For
                            End If
                            ' The type name is lowercased for the Select. For example, String
                            ' gives "string" and Int32 gives "int32". A Nullable(Of Decimal) gives
                            ' "nullable`1", which falls to Case Else and adds no field.
                            Dim PropName As String = prop.PropertyType.Name.ToLower
                            Select Case PropName
                                Case "string"
                                    fields.Add(AddField(ValorDato_, "TEXTO", ValorDato))
                                Case "int32"
                                    fields.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                Case "datetime"
                                    ' An unset DateTime holds its minimum value, which formats as
                                    ' "0001-01-01 00:00:00", so such dates are dropped. The value
                                    ' reaches here as a culture-formatted string, which
                                    ' Convert.ToDateTime parses back under the same current
                                    ' culture.
                                    If Convert.ToDateTime(ValorDato).ToString("yyyy-MM-dd HH:mm:ss") <> "0001-01-01 00:00:00" Then
                                        fields.Add(AddField(ValorDato_, "FECHA", ValorDato))
                                    End If
                                Case "decimal"
                                    fields.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                Case "boolean"
                                    fields.Add(AddField(ValorDato_, "SINO", ValorDato))
                                ' Object-typed and other header properties produce no field.
                                Case "object"

                                Case Else

                            End Select
                        End If
                    Catch ex As Exception
                    End Try

                Next

                'recorrer receptor
                ValorDato = ""
                ' This loop uses the same mapping as the header loop, and its fields are appended
                ' to the same list. It adds a text filter: any value whose text contains
                ' "01/01/0001" or "0001/01/01" is skipped, even a string property.
                For Each prop2 As Reflection.PropertyInfo In Prefactura.Receptor.GetType.GetProperties()
                    Try
                        ValorDato = prop2.GetValue(Prefactura.Receptor, Nothing).ToString

                        If ValorDato <> "" And Not ValorDato.Contains("01/01/0001") And Not ValorDato.Contains("0001/01/01") Then
                            ValorDato_ = FieldName_Enc(prop2.Name.ToLower)
                            Dim PropName As String = prop2.PropertyType.Name.ToLower

                            Select Case PropName
                                Case "string"
                                    fields.Add(AddField(ValorDato_, "TEXTO", ValorDato))
                                Case "int32"
                                    fields.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                Case "datetime"
                                    If Convert.ToDateTime(ValorDato).ToString("yyyy-MM-dd HH:mm:ss") <> "0001-01-01 00:00:00" Then
                                        fields.Add(AddField(ValorDato_, "FECHA", ValorDato))
                                    End If
                                Case "decimal"
                                    fields.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                Case "boolean"
                                    fields.Add(AddField(ValorDato_, "SINO", ValorDato))
                                Case "object"

                                Case Else

                            End Select
                        End If
                    Catch ex As Exception
                    End Try

                Next

                'recorrer detalle
                Dim details_det As New List(Of CLS_CreateRow.Details)
                ' The counter gives 1-based detail ids. Three detail lines get idDetail 1, 2 and
                ' 3, in the enumeration order of Detalle.
                Dim po As Integer = 0
                For Each detail As CLS_OperacionDetalleInfo In Prefactura.Detalle
                    Dim detail_det As New CLS_CreateRow.Details

                    po = po + 1
                    detail_det.idDetail = po
                    detail_det.fields_det = New List(Of CLS_CreateRow.Fields)

                    For Each prop As Reflection.PropertyInfo In detail.GetType.GetProperties()
                        Try
                            ValorDato = prop.GetValue(detail, Nothing).ToString

                            If ValorDato <> "" And Not ValorDato.Contains("01/01/0001") And Not ValorDato.Contains("0001/01/01") Then
                                ' Detail names go through FieldName_Det instead of FieldName_Enc.
                                ValorDato_ = FieldName_Det(prop.Name.ToLower)
                                Dim PropName As String = prop.PropertyType.Name.ToLower
                                Select Case PropName
                                    Case "string"
                                        detail_det.fields_det.Add(AddField(ValorDato_, "TEXTO", ValorDato))
                                    Case "int32"
                                        detail_det.fields_det.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                    Case "datetime"
                                        If Convert.ToDateTime(ValorDato).ToString("yyyy-MM-dd HH:mm:ss") <> "0001-01-01 00:00:00" Then
                                            detail_det.fields_det.Add(AddField(ValorDato_, "FECHA", ValorDato))
                                        End If
                                    Case "decimal"
                                        detail_det.fields_det.Add(AddField(ValorDato_, "NUMERO", Convert.ToDecimal(ValorDato)))
                                    Case "boolean"
                                        detail_det.fields_det.Add(AddField(ValorDato_, "SINO", ValorDato))
                                    ' Object-typed and other unlisted detail properties add no field;
                                    ' their name goes to the log file.
                                    Case "object"
                                        CLS_EventLog.AppendToLogFile(prop.Name.ToLower)
                                    Case Else
                                        CLS_EventLog.AppendToLogFile(prop.Name.ToLower)
                                End Select
                            End If
                        Catch ex As Exception
                        End Try

                    Next

                    ' A detail is added even when none of its properties produced a field, so it
                    ' keeps its idDetail with an empty list.
                    details_det.Add(detail_det)
                Next

                ' Header and receptor fields share fields_enc. If both map to the same name, that
                ' name appears twice in the list.
                booking_.fields_enc = fields
                booking_.details = details_det

                createRow_.bookrowinfo = booking_
                createRow_.action = "CREATEROW"
                createRow_.bookid = Prefactura.BookId
                createRow_.id = 0

                ' Default System.Text.Json options are used, so the JSON property names match the
                ' CLS_CreateRow member names exactly.
                Dim jsonText = Json.JsonSerializer.Serialize(createRow_)
                ' The whole payload, including any receptor data, is written to the log before
                ' sending.
                CLS_EventLog.AppendToLogFile($"post: {jsonText}")

                ' The serialized text is the only input to the call. Its Short result decides the
                ' return value.
                Dim result As Short = Await BE.CreateRowAsync(jsonText)

                Return result > 0
            Catch ex As Exception
                ' Only the message is logged, not the stack. Errors from individual properties
                ' never reach this handler.
                CLS_EventLog.AppendToLogFile($"SaveAsync: {ex.Message}")
                Return False
            End Try
        End Function

    End Class

End Namespace
