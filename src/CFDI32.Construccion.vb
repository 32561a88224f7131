' Turns filled-in Comprobante32, Emisor32, Receptor32, Conceptos32, Impuestos32 and Complementos32
' objects into two outputs. CFDiaXML builds the cfdi:Comprobante document as UTF-8 bytes, and
' CFDiaCadena builds a pipe-separated string from the same values. Both walk the nodes in the same
' order: Comprobante fields, Emisor with its addresses and regimes, Receptor, each Concepto with
' its sub-nodes, taxes, then complements. Both apply the same emptiness and -1 sentinel tests to
' the fields they share. The arrays the node classes grow keep an unused slot 0, so every loop
' over them starts at index 1.
Imports Microsoft.VisualBasic
Imports evvizo.xml
Imports System.Xml
Partial Public Class CFDI32

#Region "Construir XML"

    ''' <summary>
    ''' Builds the whole invoice tree in one XmlDocument and returns it serialized. SelloDigital is
    ''' copied verbatim into the sello attribute; nothing here computes or checks it. When
    ''' Habilitar_Impuestos is False the Impuestos argument is ignored, but an empty cfdi:Impuestos
    ''' element is still written. Complementos drives both the extra namespace declarations on the
    ''' root and the cfdi:Complemento children, so the same object must be used for both passes
    ''' inside this method.
    ''' </summary>
    Private Function CFDiaXML(ByVal SelloDigital As String, _
                               ByVal Comprobante As CFDI32.Comprobante32, _
                               ByVal Emisor As CFDI32.Emisor32, _
                               ByVal Receptor As CFDI32.Receptor32, _
                               ByVal Conceptos As CFDI32.Conceptos32, _
                               ByVal Complementos As CFDI32.Complementos32, _
                               ByVal Habilitar_Impuestos As Boolean, _
                               ByVal Impuestos As CFDI32.Impuestos32) As Byte()
        ' Every element and attribute below is created through this one document, because
        ' XmlDocument only accepts child nodes that it owns.
        Dim Document As XmlDocument = New XmlDocument
        Dim Declaracion As XmlDeclaration
        Dim schemaLocation As String
        Dim et_impuestos As XmlElement
        Dim et_concepto As XmlElement
        Dim et_conceptos As XmlElement
        Dim et_Emisor As XmlElement
        Dim et_Receptor As XmlElement
        Dim et_Regimen As XmlElement
        Dim et_DomicilioFiscal As XmlElement
        Dim et_ExpedidoEn As XmlElement
        Dim et_Comprobante As XmlElement
        Dim et_Complemento As XmlElement
        Dim Domicilio_Fiscal As Emisor32.DomicilioFiscal32
        Dim Expedido_En As Emisor32.ExpedidoEn32
        Dim Nodo_Domicilio As Receptor32.Domicilio32
        Dim Nodo_Concepto As CFDI32.Conceptos32.resConcepto
        Dim Nodo_InformacionAduanera As Conceptos32.InformacionAduanera32
        Dim Nodo_CuentaPredial As Conceptos32.CuentaPredial32
        Dim Nodo_InstitucionEducativa As Conceptos32.InstitucionEducativa32
        Dim Nodo_Regimen As Emisor32.RegimenFiscal32
        Dim Nodo_Donatarias As CFDI32.Complementos32.Donatarias32
        Dim Nodo_Divisas As CFDI32.Complementos32.Divisas32
        Dim Nodo_ImpLocal As CFDI32.Complementos32.ImpuestosLocales32
        Dim i As Integer
        Dim j As Integer
        Dim xmlns_cfdi As XmlAttribute
        Dim xmlns_xsi As XmlAttribute
        Dim xsi_schemaLocation As XmlAttribute
        Dim cfdi_version As XmlAttribute
        Dim cfdi_fecha As XmlAttribute
        Dim cfdi_formaDePago As XmlAttribute
        Dim cfdi_noCertificado As XmlAttribute
        Dim cfdi_certificado As XmlAttribute
        Dim cfdi_subTotal As XmlAttribute
        Dim cfdi_total As XmlAttribute
        Dim cfdi_metodoDePago As XmlAttribute
        Dim cfdi_tipoDeComprobante As XmlAttribute
        Dim cfdi_LugarExpedicion As XmlAttribute
        Dim cfdi_sello As XmlAttribute
        '0 - Opcionales
        Dim cfdi_serie As XmlAttribute
        Dim cfdi_folio As XmlAttribute
        Dim cfdi_condicionesDePago As XmlAttribute
        Dim cfdi_descuento As XmlAttribute
        Dim cfdi_motivoDescuento As XmlAttribute
        Dim cfdi_Moneda As XmlAttribute
        Dim cfdi_TipoCambio As XmlAttribute
        Dim Cv32_NumCtaPago As XmlAttribute
        Dim Cv32_FolioFiscalOrig As XmlAttribute
        Dim Cv32_FechaFolioFiscalOrig As XmlAttribute
        Dim Cv32_MontoFolioFiscalOrig As XmlAttribute
        Dim Et_ComplementoConcepto As XmlElement
        Dim Doc_MemoryStream As System.IO.MemoryStream
        Dim cfdi_descripcion As XmlAttribute
        Dim cfdi_valorUnitario As XmlAttribute
        Dim cfdi_importe As XmlAttribute
        Dim cfdi_noIdentificacion As XmlAttribute
        Dim cfdi_unidad As XmlAttribute
        Dim cfdi_cantidad As XmlAttribute
        Dim Attr_CuentaPredial As XmlAttribute
        Dim et_InformacionAduanera As XmlElement
        Dim cfdi_numero_InfAduanera As XmlAttribute
        Dim cfdi_fecha_InfAduanera As XmlAttribute
        Dim cfdi_aduana_InfAduanera As XmlAttribute
        Dim cp_version_instEducativas As XmlAttribute
        Dim cp_nombreAlumno_instEducativas As XmlAttribute
        Dim cp_CURP_instEducativas As XmlAttribute
        Dim cp_nivelEducativo_instEducativas As XmlAttribute
        Dim cp_autRVOE_instEducativas As XmlAttribute
        Dim cp_rfcPago_instEducativas As XmlAttribute
        Dim et_CuentaPredial As XmlElement
        Dim et_instEducativas As XmlElement
        '2 - Impuestos
        Dim cfdi_totalImpuestosRetenidos As XmlAttribute
        Dim cfdi_totalImpuestosTrasladados As XmlAttribute
        Dim cfdi_impuestoRetención As XmlAttribute
        Dim cfdi_importeRetención As XmlAttribute
        Dim cfdi_impuestoTraslado As XmlAttribute
        Dim cfdi_tasaTraslado As XmlAttribute
        Dim cfdi_importeTraslado As XmlAttribute
        Dim et_Retención As XmlElement
        Dim et_Traslado As XmlElement
        Dim et_Retenciones As XmlElement
        Dim et_Traslados As XmlElement
        Dim Attr_DonatXMLns_namespace As XmlAttribute
        Dim DONAT_version As XmlAttribute
        Dim DONAT_noAutorizacion As XmlAttribute
        Dim DONAT_fechaAutorizacion As XmlAttribute
        Dim DONAT_leyenda As XmlAttribute
        Dim ET_Donatarias As XmlElement
        Dim ET_Divisas As XmlElement
        Dim Attr_DivisasXMLns_namespace As XmlAttribute
        Dim DIVISAS_version As XmlAttribute
        Dim DIVISAS_tipoOperacion As XmlAttribute
        Dim ET_ImpLocal As XmlElement
        Dim Attr_ImpLocal_XMLns_namespace As XmlAttribute
        Dim implocal_version As XmlAttribute
        Dim implocal_TotaldeRetenciones As XmlAttribute
        Dim implocal_TotaldeTraslados As XmlAttribute
        Dim ET_RetencionLocal As XmlElement
        Dim ET_TrasladoLocal As XmlElement
        Dim IMPLOCAL_ImpLocRetenido As XmlAttribute
        Dim IMPLOCAL_TasadeRetencion As XmlAttribute
        Dim IMPLOCAL_Importe As XmlAttribute
        Dim IMPLOCAL_ImpLocTrasladado As XmlAttribute
        Dim IMPLOCAL_TasadeTraslado As XmlAttribute
        Dim IMPLOCAL_TasadeImporte As XmlAttribute
        Dim resComplemento As Complementos32.resComplementos
        Dim indiceComplemento As Integer
        ' The declaration is the first child, ahead of the root appended at the end. Its UTF-8
        ' encoding is what Document.Save uses when it writes to the memory stream.
        Declaracion = Document.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        Document.AppendChild(Declaracion)
        'Declarar Comprobante
        et_Comprobante = Document.CreateElement("cfdi", "Comprobante", "http://www.sat.gob.mx/cfd/3")
        ' The xmlns:cfdi and xmlns:xsi declarations are plain attributes with literal names. The
        ' xsi:schemaLocation attribute is created in the XMLSchema-instance namespace so that it
        ' gets the xsi prefix.
        xmlns_cfdi = Document.CreateAttribute("xmlns:cfdi")
        xmlns_xsi = Document.CreateAttribute("xmlns:xsi")
        xsi_schemaLocation = Document.CreateAttribute("xsi", "schemaLocation", "http://www.w3.org/2001/XMLSchema-instance")
        xmlns_cfdi.Value = "http://www.sat.gob.mx/cfd/3"
        xmlns_xsi.Value = "http://www.w3.org/2001/XMLSchema-instance"
        ' schemaLocation starts with the namespace/XSD pair for CFDI 3.2 and grows by one pair for
        ' each complement and for iedu below. It is assigned to the attribute only after both
        ' pre-passes, once all pairs are known.
        schemaLocation = "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv32.xsd"
        ' ValueAt turns True on the first AgregarComplemento call. IsType always has an unused
        ' slot 0 whose value happens to be 0, the Donatarias code, so real entries start at 1 and
        ' Length >= 2 means at least one was added. For example, adding Divisas and then
        ' ImpuestosLocales gives IsType {0, 1, 2}, and the loop visits codes 1 and 2.
        If Complementos.ValueAt() = True Then
            If Complementos.IsType.Length >= 2 Then
                For indiceComplemento = 1 To Complementos.IsType.Length - 1
                    ' Codes 0, 1 and 2 are the values written by the Donatarias32, Divisas32 and
                    ' ImpuestosLocales32 overloads of AgregarComplemento. Each adds its schema
                    ' pair and declares its prefix on the root, so the children built later under
                    ' cfdi:Complemento can use donat, divisas or implocal.
                    Select Case Complementos.IsType(indiceComplemento)
                        Case 0
                            schemaLocation &= " http://www.sat.gob.mx/donat http://www.sat.gob.mx/sitio_internet/cfd/donat/donat11.xsd"
                            Attr_DonatXMLns_namespace = Document.CreateAttribute("xmlns:donat")
                            Attr_DonatXMLns_namespace.Value = "http://www.sat.gob.mx/donat"
                            et_Comprobante.Attributes.Append(Attr_DonatXMLns_namespace)
                        Case 1
                            schemaLocation &= " http://www.sat.gob.mx/divisas http://www.sat.gob.mx/sitio_internet/cfd/divisas/divisas.xsd"
                            Attr_DivisasXMLns_namespace = Document.CreateAttribute("xmlns:divisas")
                            Attr_DivisasXMLns_namespace.Value = "http://www.sat.gob.mx/divisas"
                            et_Comprobante.Attributes.Append(Attr_DivisasXMLns_namespace)
                        Case 2
                            schemaLocation &= " http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd"
                            Attr_ImpLocal_XMLns_namespace = Document.CreateAttribute("xmlns:implocal")
                            Attr_ImpLocal_XMLns_namespace.Value = "http://www.sat.gob.mx/implocal"
                            et_Comprobante.Attributes.Append(Attr_ImpLocal_XMLns_namespace)
                    End Select
                Next
            End If
        End If
        ' Pre-pass over the conceptos that only looks for an iedu flag. Only the AgregarConcepto
        ' overloads that take an InstitucionEducativa32 set iedu; the others leave the structure
        ' default of False. Exit For stops after the first match, so the iedu pair and the
        ' xmlns:iedu declaration appear once however many conceptos carry school data.
        For i = 0 To Conceptos.Count - 1
            Nodo_Concepto = Conceptos.Read(i)
            If Nodo_Concepto.iedu = True Then
                schemaLocation &= " http://www.sat.gob.mx/iedu http://www.sat.gob.mx/sitio_internet/cfd/iedu/iedu.xsd"
                Dim iedu_xmlns As XmlAttribute = Document.CreateAttribute("xmlns:iedu")
                iedu_xmlns.Value = "http://www.sat.gob.mx/iedu"
                et_Comprobante.Attributes.Append(iedu_xmlns)
                Exit For
            End If
        Next
        ' Attribute order on the root follows the append order. Any complement and iedu
        ' declarations come first, then xmlns:cfdi, xsi:schemaLocation, xmlns:xsi and then the
        ' fields from version onward.
        xsi_schemaLocation.Value = schemaLocation
        et_Comprobante.Attributes.Append(xmlns_cfdi)
        et_Comprobante.Attributes.Append(xsi_schemaLocation)
        et_Comprobante.Attributes.Append(xmlns_xsi)
        ' The version is fixed at 3.2 and matches the "||3.2" that opens the string built by
        ' CFDiaCadena.
        cfdi_version = Document.CreateAttribute("version")
        cfdi_version.Value = "3.2"
        et_Comprobante.Attributes.Append(cfdi_version)
        ' For optional text fields an empty string means absent and the attribute is omitted. The
        ' Comprobante32 fields start as "" and Nuevo's optional parameters default to "".
        If Comprobante.serie.Length >= 1 Then
            cfdi_serie = Document.CreateAttribute("serie")
            cfdi_serie.Value = Comprobante.serie
            et_Comprobante.Attributes.Append(cfdi_serie)
        End If
        If Comprobante.folio.Length >= 1 Then
            cfdi_folio = Document.CreateAttribute("folio")
            cfdi_folio.Value = Comprobante.folio
            et_Comprobante.Attributes.Append(cfdi_folio)
        End If
        cfdi_fecha = Document.CreateAttribute("fecha")
        ' The pattern gives a four-digit year, month and day, a literal T, and a 24-hour time down
        ' to seconds, with no fraction or offset. CFDiaCadena formats fecha with the identical
        ' pattern.
        cfdi_fecha.Value = Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        et_Comprobante.Attributes.Append(cfdi_fecha)
        cfdi_sello = Document.CreateAttribute("sello")
        ' The seal is inserted as received. The callers in CFDI32.vb only reject an empty
        ' SelloDigital before calling here.
        cfdi_sello.Value = SelloDigital
        et_Comprobante.Attributes.Append(cfdi_sello)
        cfdi_formaDePago = Document.CreateAttribute("formaDePago")
        cfdi_formaDePago.Value = Comprobante.formaDePago
        et_Comprobante.Attributes.Append(cfdi_formaDePago)
        cfdi_noCertificado = Document.CreateAttribute("noCertificado")
        cfdi_noCertificado.Value = Comprobante.noCertificado
        et_Comprobante.Attributes.Append(cfdi_noCertificado)
        If Comprobante.certificado.Length >= 1 Then
            cfdi_certificado = Document.CreateAttribute("certificado")
            cfdi_certificado.Value = Comprobante.certificado
            et_Comprobante.Attributes.Append(cfdi_certificado)
        End If
        If Comprobante.condicionesDePago.Length >= 1 Then
            cfdi_condicionesDePago = Document.CreateAttribute("condicionesDePago")
            cfdi_condicionesDePago.Value = Comprobante.condicionesDePago
            et_Comprobante.Attributes.Append(cfdi_condicionesDePago)
        End If
        cfdi_subTotal = Document.CreateAttribute("subTotal")
        ' Double values are converted to text implicitly when assigned to Value. The same happens
        ' to subTotal, total and the other amounts below.
        cfdi_subTotal.Value = Comprobante.subTotal
        et_Comprobante.Attributes.Append(cfdi_subTotal)
        ' descuento starts at -1, and Nuevo defaults it to -1, to mean "not given". Zero is a real
        ' discount and is written as "0", while an omitted discount leaves -1 and produces no
        ' attribute. CFDiaCadena uses the same test.
        If Comprobante.descuento >= 0 Then
            cfdi_descuento = Document.CreateAttribute("descuento")
            cfdi_descuento.Value = Comprobante.descuento
            et_Comprobante.Attributes.Append(cfdi_descuento)
        End If
        If Comprobante.motivoDescuento.Length >= 1 Then
            cfdi_motivoDescuento = Document.CreateAttribute("motivoDescuento")
            cfdi_motivoDescuento.Value = Comprobante.motivoDescuento
            et_Comprobante.Attributes.Append(cfdi_motivoDescuento)
        End If
        If Comprobante.TipoCambio.Length >= 1 Then
            cfdi_TipoCambio = Document.CreateAttribute("TipoCambio")
            cfdi_TipoCambio.Value = Comprobante.TipoCambio
            et_Comprobante.Attributes.Append(cfdi_TipoCambio)
        End If
        If Comprobante.Moneda.Length >= 1 Then
            cfdi_Moneda = Document.CreateAttribute("Moneda")
            cfdi_Moneda.Value = Comprobante.Moneda
            et_Comprobante.Attributes.Append(cfdi_Moneda)
        End If
        cfdi_total = Document.CreateAttribute("total")
        cfdi_total.Value = Comprobante.total
        et_Comprobante.Attributes.Append(cfdi_total)
        cfdi_metodoDePago = Document.CreateAttribute("metodoDePago")
        cfdi_metodoDePago.Value = Comprobante.metodoDePago
        et_Comprobante.Attributes.Append(cfdi_metodoDePago)
        cfdi_tipoDeComprobante = Document.CreateAttribute("tipoDeComprobante")
        ' ToString on the opTipoDeComprobante enum yields the member name, so the attribute reads
        ' ingreso, egreso or traslado. The integers 0 to 2 never appear.
        cfdi_tipoDeComprobante.Value = Comprobante.tipoDeComprobante.ToString
        et_Comprobante.Attributes.Append(cfdi_tipoDeComprobante)
        cfdi_LugarExpedicion = Document.CreateAttribute("LugarExpedicion")
        cfdi_LugarExpedicion.Value = Comprobante.LugarExpedicion
        et_Comprobante.Attributes.Append(cfdi_LugarExpedicion)
        If Comprobante.NumCtaPago.Length >= 1 Then
            Cv32_NumCtaPago = Document.CreateAttribute("NumCtaPago")
            Cv32_NumCtaPago.Value = Comprobante.NumCtaPago
            et_Comprobante.Attributes.Append(Cv32_NumCtaPago)
        End If
        If Comprobante.FolioFiscalOrig.Length >= 1 Then
            Cv32_FolioFiscalOrig = Document.CreateAttribute("FolioFiscalOrig")
            Cv32_FolioFiscalOrig.Value = Comprobante.FolioFiscalOrig
            et_Comprobante.Attributes.Append(Cv32_FolioFiscalOrig)
        End If
        ' The string literal is converted to a Date for the comparison. It equals the default
        ' Nuevo uses when FechaFolioFiscalOrig is omitted, so the attribute appears only for a
        ' later date. CFDiaCadena repeats this test.
        If Comprobante.FechaFolioFiscalOrig > "1/1/1991" Then
            Cv32_FechaFolioFiscalOrig = Document.CreateAttribute("FechaFolioFiscalOrig")
            Cv32_FechaFolioFiscalOrig.Value = Format(Comprobante.FechaFolioFiscalOrig, "yyyy-MM-ddTHH:mm:ss")
            et_Comprobante.Attributes.Append(Cv32_FechaFolioFiscalOrig)
        End If
        ' The -1 sentinel again: MontoFolioFiscalOrig defaults to -1 in both the field and Nuevo,
        ' so only a value of zero or more is written.
        If Comprobante.MontoFolioFiscalOrig >= 0 Then
            Cv32_MontoFolioFiscalOrig = Document.CreateAttribute("MontoFolioFiscalOrig")
            Cv32_MontoFolioFiscalOrig.Value = Comprobante.MontoFolioFiscalOrig
            et_Comprobante.Attributes.Append(Cv32_MontoFolioFiscalOrig)
        End If
        'Declarar Emisor
        et_Emisor = Document.CreateElement("cfdi", "Emisor", "http://www.sat.gob.mx/cfd/3")
        ' rfc is written without a check here because the callers run verificarEmisor first, which
        ' throws unless rfc has 12 or 13 characters.
        Dim cfdi_rfc As XmlAttribute = Document.CreateAttribute("rfc")
        cfdi_rfc.Value = Emisor.rfc
        et_Emisor.Attributes.Append(cfdi_rfc)
        If Emisor.nombre.Length >= 1 Then
            Dim cfdi_nombre As XmlAttribute = Document.CreateAttribute("nombre")
            cfdi_nombre.Value = Emisor.nombre
            et_Emisor.Attributes.Append(cfdi_nombre)
        End If
        ' ValueAt reports the DomicilioFiscal flag, which only a successful
        ' EstablecerDomicilioFiscal sets, and ReadAt returns the stored object. calle, municipio,
        ' estado, pais and codigoPostal are written unconditionally because
        ' EstablecerDomicilioFiscal refuses a domicile with any of them empty.
        If Emisor.ValueAt = True Then
            Domicilio_Fiscal = Emisor.ReadAt
            et_DomicilioFiscal = Document.CreateElement("cfdi", "DomicilioFiscal", "http://www.sat.gob.mx/cfd/3")
            Dim calle As XmlAttribute = Document.CreateAttribute("calle")
            calle.Value = Domicilio_Fiscal.calle
            et_DomicilioFiscal.Attributes.Append(calle)
            If Domicilio_Fiscal.noExterior.Length >= 1 Then
                Dim noExterior As XmlAttribute = Document.CreateAttribute("noExterior")
                noExterior.Value = Domicilio_Fiscal.noExterior
                et_DomicilioFiscal.Attributes.Append(noExterior)
            End If
            If Domicilio_Fiscal.noInterior.Length >= 1 Then
                Dim noInterior As XmlAttribute = Document.CreateAttribute("noInterior")
                noInterior.Value = Domicilio_Fiscal.noInterior
                et_DomicilioFiscal.Attributes.Append(noInterior)
            End If
            If Domicilio_Fiscal.colonia.Length >= 1 Then
                Dim colonia As XmlAttribute = Document.CreateAttribute("colonia")
                colonia.Value = Domicilio_Fiscal.colonia
                et_DomicilioFiscal.Attributes.Append(colonia)
            End If
            If Domicilio_Fiscal.localidad.Length >= 1 Then
                Dim localidad As XmlAttribute = Document.CreateAttribute("localidad")
                localidad.Value = Domicilio_Fiscal.localidad
                et_DomicilioFiscal.Attributes.Append(localidad)
            End If
            If Domicilio_Fiscal.referencia.Length >= 1 Then
                Dim referencia As XmlAttribute = Document.CreateAttribute("referencia")
                referencia.Value = Domicilio_Fiscal.referencia
                et_DomicilioFiscal.Attributes.Append(referencia)
            End If
            Dim municipio As XmlAttribute = Document.CreateAttribute("municipio")
            municipio.Value = Domicilio_Fiscal.municipio
            et_DomicilioFiscal.Attributes.Append(municipio)
            Dim estado As XmlAttribute = Document.CreateAttribute("estado")
            estado.Value = Domicilio_Fiscal.estado
            et_DomicilioFiscal.Attributes.Append(estado)
            Dim pais As XmlAttribute = Document.CreateAttribute("pais")
            pais.Value = Domicilio_Fiscal.pais
            et_DomicilioFiscal.Attributes.Append(pais)
            Dim codigoPostal As XmlAttribute = Document.CreateAttribute("codigoPostal")
            codigoPostal.Value = Domicilio_Fiscal.codigoPostal
            et_DomicilioFiscal.Attributes.Append(codigoPostal)
            et_Emisor.AppendChild(et_DomicilioFiscal)
        End If
        ' Value and Read pair with ExpedidoEn, unlike ValueAt and ReadAt above. Only pais is
        ' mandatory for this node, since EstablecerExpedidoEn requires it, so every other
        ' attribute is guarded by a length test.
        If Emisor.Value = True Then
            Expedido_En = Emisor.Read
            et_ExpedidoEn = Document.CreateElement("cfdi", "ExpedidoEn", "http://www.sat.gob.mx/cfd/3")
            If Expedido_En.calle.Length >= 1 Then
                Dim calle As XmlAttribute = Document.CreateAttribute("calle")
                calle.Value = Expedido_En.calle
                et_ExpedidoEn.Attributes.Append(calle)
            End If
            If Expedido_En.noExterior.Length >= 1 Then
                Dim noExterior As XmlAttribute = Document.CreateAttribute("noExterior")
                noExterior.Value = Expedido_En.noExterior
                et_ExpedidoEn.Attributes.Append(noExterior)
            End If
            If Expedido_En.noInterior.Length >= 1 Then
                Dim noInterior As XmlAttribute = Document.CreateAttribute("noInterior")
                noInterior.Value = Expedido_En.noInterior
                et_ExpedidoEn.Attributes.Append(noInterior)
            End If
            If Expedido_En.colonia.Length >= 1 Then
                Dim colonia As XmlAttribute = Document.CreateAttribute("colonia")
                colonia.Value = Expedido_En.colonia
                et_ExpedidoEn.Attributes.Append(colonia)
            End If
            If Expedido_En.localidad.Length >= 1 Then
                Dim localidad As XmlAttribute = Document.CreateAttribute("localidad")
                localidad.Value = Expedido_En.localidad
                et_ExpedidoEn.Attributes.Append(localidad)
            End If
            If Expedido_En.referencia.Length >= 1 Then
                Dim referencia As XmlAttribute = Document.CreateAttribute("referencia")
                referencia.Value = Expedido_En.referencia
                et_ExpedidoEn.Attributes.Append(referencia)
            End If
            If Expedido_En.municipio.Length >= 1 Then
                Dim municipio As XmlAttribute = Document.CreateAttribute("municipio")
                municipio.Value = Expedido_En.municipio
                et_ExpedidoEn.Attributes.Append(municipio)
            End If
            If Expedido_En.estado.Length >= 1 Then
                Dim estado As XmlAttribute = Document.CreateAttribute("estado")
                estado.Value = Expedido_En.estado
                et_ExpedidoEn.Attributes.Append(estado)
            End If
            Dim pais As XmlAttribute = Document.CreateAttribute("pais")
            pais.Value = Expedido_En.pais
            et_ExpedidoEn.Attributes.Append(pais)
            If Expedido_En.codigoPostal.Length >= 1 Then
                Dim codigoPostal As XmlAttribute = Document.CreateAttribute("codigoPostal")
                codigoPostal.Value = Expedido_En.codigoPostal
                et_ExpedidoEn.Attributes.Append(codigoPostal)
            End If
            et_Emisor.AppendChild(et_ExpedidoEn)
        End If
        ' Regimen is a string array whose slot 0 is never filled, and AgregarRegimen appends from
        ' index 1. Emisor32.Nuevo requires Length > 1, so at least one regime is present. For
        ' example, two AgregarRegimen calls give a length of 3, and the loop emits two
        ' cfdi:RegimenFiscal elements in the order they were added.
        Nodo_Regimen = Emisor.ReadValue
        For j = 1 To Nodo_Regimen.Regimen.Length - 1
            et_Regimen = Document.CreateElement("cfdi", "RegimenFiscal", "http://www.sat.gob.mx/cfd/3")
            Dim Regimen As XmlAttribute = Document.CreateAttribute("Regimen")
            Regimen.Value = Nodo_Regimen.Regimen(j)
            et_Regimen.Attributes.Append(Regimen)
            et_Emisor.AppendChild(et_Regimen)
        Next
        ' Emisor's children are appended in the order DomicilioFiscal, ExpedidoEn, RegimenFiscal.
        ' CFDiaCadena emits the same pieces in the same order.
        et_Comprobante.AppendChild(et_Emisor)
        'Declarar Receptor
        et_Receptor = Document.CreateElement("cfdi", "Receptor", "http://www.sat.gob.mx/cfd/3")
        ' The receptor rfc passes the same 12-or-13-character check, verificarReceptor, before
        ' this method runs.
        Dim cfdi_rfc_receptor As XmlAttribute = Document.CreateAttribute("rfc")
        cfdi_rfc_receptor.Value = Receptor.rfc
        et_Receptor.Attributes.Append(cfdi_rfc_receptor)
        If Receptor.nombre.Length >= 1 Then
            Dim cfdi_nombre_receptor As XmlAttribute = Document.CreateAttribute("nombre")
            cfdi_nombre_receptor.Value = Receptor.nombre
            et_Receptor.Attributes.Append(cfdi_nombre_receptor)
        End If
        ' Receptor.Value is the flag set by EstablecerDomicilio, which requires a non-empty pais.
        ' The element is named Domicilio even though it reuses the et_DomicilioFiscal variable;
        ' that variable's earlier node is already attached to Emisor.
        If Receptor.Value = True Then
            Nodo_Domicilio = Receptor.Read
            et_DomicilioFiscal = Document.CreateElement("cfdi", "Domicilio", "http://www.sat.gob.mx/cfd/3")
            If Nodo_Domicilio.calle.Length >= 1 Then
                Dim calle As XmlAttribute = Document.CreateAttribute("calle")
                calle.Value = Nodo_Domicilio.calle
                et_DomicilioFiscal.Attributes.Append(calle)
            End If
            If Nodo_Domicilio.noExterior.Length >= 1 Then
                Dim noExterior As XmlAttribute = Document.CreateAttribute("noExterior")
                noExterior.Value = Nodo_Domicilio.noExterior
                et_DomicilioFiscal.Attributes.Append(noExterior)
            End If
            If Nodo_Domicilio.noInterior.Length >= 1 Then
                Dim noInterior As XmlAttribute = Document.CreateAttribute("noInterior")
                noInterior.Value = Nodo_Domicilio.noInterior
                et_DomicilioFiscal.Attributes.Append(noInterior)
            End If
            If Nodo_Domicilio.colonia.Length >= 1 Then
                Dim colonia As XmlAttribute = Document.CreateAttribute("colonia")
                colonia.Value = Nodo_Domicilio.colonia
                et_DomicilioFiscal.Attributes.Append(colonia)
            End If
            If Nodo_Domicilio.localidad.Length >= 1 Then
                Dim localidad As XmlAttribute = Document.CreateAttribute("localidad")
                localidad.Value = Nodo_Domicilio.localidad
                et_DomicilioFiscal.Attributes.Append(localidad)
            End If
            If Nodo_Domicilio.referencia.Length >= 1 Then
                Dim referencia As XmlAttribute = Document.CreateAttribute("referencia")
                referencia.Value = Nodo_Domicilio.referencia
                et_DomicilioFiscal.Attributes.Append(referencia)
            End If
            If Nodo_Domicilio.municipio.Length >= 1 Then
                Dim municipio As XmlAttribute = Document.CreateAttribute("municipio")
                municipio.Value = Nodo_Domicilio.municipio
                et_DomicilioFiscal.Attributes.Append(municipio)
            End If
            If Nodo_Domicilio.estado.Length >= 1 Then
                Dim estado As XmlAttribute = Document.CreateAttribute("estado")
                estado.Value = Nodo_Domicilio.estado
                et_DomicilioFiscal.Attributes.Append(estado)
            End If
            Dim pais As XmlAttribute = Document.CreateAttribute("pais")
            pais.Value = Nodo_Domicilio.pais
            et_DomicilioFiscal.Attributes.Append(pais)
            If Nodo_Domicilio.codigoPostal.Length >= 1 Then
                Dim codigoPostal As XmlAttribute = Document.CreateAttribute("codigoPostal")
                codigoPostal.Value = Nodo_Domicilio.codigoPostal
                et_DomicilioFiscal.Attributes.Append(codigoPostal)
            End If
            et_Receptor.AppendChild(et_DomicilioFiscal)
        End If
        et_Comprobante.AppendChild(et_Receptor)
        'Declarar Conceptos
        et_conceptos = Document.CreateElement("cfdi", "Conceptos", "http://www.sat.gob.mx/cfd/3")
        ' Main pass over the conceptos, in the order they were added to the ArrayList. Read(i)
        ' unboxes a resConcepto structure, so Nodo_Concepto is a copy of the stored record.
        For i = 0 To Conceptos.Count - 1
            Nodo_Concepto = Conceptos.Read(i)
            et_concepto = Document.CreateElement("cfdi", "Concepto", "http://www.sat.gob.mx/cfd/3")
            cfdi_cantidad = Document.CreateAttribute("cantidad")
            ' cantidad, valorUnitario and importe were already passed through FormatNumber with
            ' six decimals by AgregarConcepto. Here they are converted to text implicitly.
            cfdi_cantidad.Value = Nodo_Concepto.cantidad
            et_concepto.Attributes.Append(cfdi_cantidad)
            cfdi_unidad = Document.CreateAttribute("unidad")
            cfdi_unidad.Value = Nodo_Concepto.unidad
            et_concepto.Attributes.Append(cfdi_unidad)
            ' The AgregarConcepto overloads without a noIdentificacion parameter store "", which
            ' makes this attribute disappear.
            If Nodo_Concepto.noIdentificacion.Length >= 1 Then
                cfdi_noIdentificacion = Document.CreateAttribute("noIdentificacion")
                cfdi_noIdentificacion.Value = Nodo_Concepto.noIdentificacion
                et_concepto.Attributes.Append(cfdi_noIdentificacion)
            End If
            cfdi_descripcion = Document.CreateAttribute("descripcion")
            cfdi_descripcion.Value = Nodo_Concepto.descripcion
            et_concepto.Attributes.Append(cfdi_descripcion)
            cfdi_valorUnitario = Document.CreateAttribute("valorUnitario")
            cfdi_valorUnitario.Value = Nodo_Concepto.valorUnitario
            et_concepto.Attributes.Append(cfdi_valorUnitario)
            cfdi_importe = Document.CreateAttribute("importe")
            cfdi_importe.Value = Nodo_Concepto.importe
            et_concepto.Attributes.Append(cfdi_importe)
            ' ia is True only for the overloads that take an InformacionAduanera32. A pedimento
            ' becomes an element only when its numero is non-empty and its fecha passes IsDate.
            ' The fecha is written as a date without time, and aduana is added only when
            ' non-empty. CFDiaCadena applies the same filter.
            If Nodo_Concepto.ia = True Then
                Nodo_InformacionAduanera = Nodo_Concepto.InformacionAduanera
                For indicePedimento As Integer = 1 To Nodo_InformacionAduanera.numero.Length - 1
                    If IsDate(Nodo_InformacionAduanera.fecha(indicePedimento)) And Nodo_InformacionAduanera.numero(indicePedimento) <> "" Then
                        et_InformacionAduanera = Document.CreateElement("cfdi", "InformacionAduanera", "http://www.sat.gob.mx/cfd/3")
                        cfdi_numero_InfAduanera = Document.CreateAttribute("numero")
                        cfdi_numero_InfAduanera.Value = Nodo_InformacionAduanera.numero(indicePedimento)
                        et_InformacionAduanera.Attributes.Append(cfdi_numero_InfAduanera)
                        cfdi_fecha_InfAduanera = Document.CreateAttribute("fecha")
                        cfdi_fecha_InfAduanera.Value = Format(Nodo_InformacionAduanera.fecha(indicePedimento), "yyyy-MM-dd")
                        et_InformacionAduanera.Attributes.Append(cfdi_fecha_InfAduanera)
                        If Nodo_InformacionAduanera.aduana(indicePedimento) <> "" Then
                            cfdi_aduana_InfAduanera = Document.CreateAttribute("aduana")
                            cfdi_aduana_InfAduanera.Value = Nodo_InformacionAduanera.aduana(indicePedimento)
                            et_InformacionAduanera.Attributes.Append(cfdi_aduana_InfAduanera)
                        End If
                        et_concepto.AppendChild(et_InformacionAduanera)
                    End If
                Next
            End If
            ' CuentaPredial32.Nuevo rejects an empty numero. An empty value here therefore means
            ' an object whose Nuevo was never called, and no element is written.
            If Nodo_Concepto.cp = True Then
                Nodo_CuentaPredial = Nodo_Concepto.CuentaPredial
                If Nodo_CuentaPredial.numero <> "" Then
                    et_CuentaPredial = Document.CreateElement("cfdi", "CuentaPredial", "http://www.sat.gob.mx/cfd/3")
                    Attr_CuentaPredial = Document.CreateAttribute("numero")
                    Attr_CuentaPredial.Value = Nodo_CuentaPredial.numero
                    et_CuentaPredial.Attributes.Append(Attr_CuentaPredial)
                    et_concepto.AppendChild(et_CuentaPredial)
                End If
            End If
            ' If InstitucionEducativa32.Nuevo was never called, nombreAlumno is Nothing, which
            ' Visual Basic compares equal to "", so no node is produced. Otherwise an
            ' iedu:instEducativas element is wrapped in a cfdi:ComplementoConcepto. Its iedu
            ' prefix was declared on the root by the pre-pass. Its version is the class's fixed
            ' "1.0", and its nivelEducativo is already the enum name with underscores turned into
            ' spaces.
            If Nodo_Concepto.iedu = True Then
                Nodo_InstitucionEducativa = Nodo_Concepto.InstitucionEducativa
                If Nodo_InstitucionEducativa.nombreAlumno <> "" Then
                    Et_ComplementoConcepto = Document.CreateElement("cfdi", "ComplementoConcepto", "http://www.sat.gob.mx/cfd/3")
                    et_instEducativas = Document.CreateElement("iedu", "instEducativas", "http://www.sat.gob.mx/iedu")

                    cp_version_instEducativas = Document.CreateAttribute("version")
                    cp_version_instEducativas.Value = Nodo_InstitucionEducativa.version
                    et_instEducativas.Attributes.Append(cp_version_instEducativas)

                    cp_nombreAlumno_instEducativas = Document.CreateAttribute("nombreAlumno")
                    cp_nombreAlumno_instEducativas.Value = Nodo_InstitucionEducativa.nombreAlumno
                    et_instEducativas.Attributes.Append(cp_nombreAlumno_instEducativas)

                    cp_CURP_instEducativas = Document.CreateAttribute("CURP")
                    cp_CURP_instEducativas.Value = Nodo_InstitucionEducativa.CURP
                    et_instEducativas.Attributes.Append(cp_CURP_instEducativas)

                    cp_nivelEducativo_instEducativas = Document.CreateAttribute("nivelEducativo")
                    cp_nivelEducativo_instEducativas.Value = Nodo_InstitucionEducativa.nivelEducativo
                    et_instEducativas.Attributes.Append(cp_nivelEducativo_instEducativas)

                    cp_autRVOE_instEducativas = Document.CreateAttribute("autRVOE")
                    cp_autRVOE_instEducativas.Value = Nodo_InstitucionEducativa.autRVOE
                    et_instEducativas.Attributes.Append(cp_autRVOE_instEducativas)
                    ' rfcPago stays Nothing when it is omitted in Nuevo, and Nothing = "" is True
                    ' in Visual Basic, so the attribute is left out. Only a value that passed the
                    ' 12-to-13-character check is written.
                    If Nodo_InstitucionEducativa.rfcPago = "" Then
                    Else
                        cp_rfcPago_instEducativas = Document.CreateAttribute("rfcPago")
                        cp_rfcPago_instEducativas.Value = Nodo_InstitucionEducativa.rfcPago
                        et_instEducativas.Attributes.Append(cp_rfcPago_instEducativas)
                    End If
                    Et_ComplementoConcepto.AppendChild(et_instEducativas)
                    et_concepto.AppendChild(Et_ComplementoConcepto)
                End If
            End If
            ' Each concepto is attached after all its sub-nodes are built, so the order inside
            ' cfdi:Conceptos matches the Conceptos32 list.
            et_conceptos.AppendChild(et_concepto)
        Next
        et_Comprobante.AppendChild(et_conceptos)
        'Impuestos
        et_impuestos = Document.CreateElement("cfdi", "Impuestos", "http://www.sat.gob.mx/cfd/3")
        ' Impuestos32 keeps both totals at -1 until the first entry of that kind is added, then
        ' starts them at 0 and sums the importes. For example, one IVA traslado with importe 16
        ' and no retenciones gives totalImpuestosTrasladados 16 and totalImpuestosRetenidos -1, so
        ' only the trasladados attribute is written.
        If Habilitar_Impuestos = True Then
            If Impuestos.totalImpuestosRetenidos >= 0 Then
                cfdi_totalImpuestosRetenidos = Document.CreateAttribute("totalImpuestosRetenidos")
                cfdi_totalImpuestosRetenidos.Value = Impuestos.totalImpuestosRetenidos
                et_impuestos.Attributes.Append(cfdi_totalImpuestosRetenidos)
            End If
            If Impuestos.totalImpuestosTrasladados >= 0 Then
                cfdi_totalImpuestosTrasladados = Document.CreateAttribute("totalImpuestosTrasladados")
                cfdi_totalImpuestosTrasladados.Value = Impuestos.totalImpuestosTrasladados
                et_impuestos.Attributes.Append(cfdi_totalImpuestosTrasladados)
            End If
            ' IsRead is the retenciones flag and IsReadAt the traslados flag. Each flag is set by
            ' the first successful AgregarImpuestosRetenidos or AgregarImpuestosTrasladados call.
            If Impuestos.IsRead Then
                et_Retenciones = Document.CreateElement("cfdi", "Retenciones", "http://www.sat.gob.mx/cfd/3")
                For i = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    et_Retención = Document.CreateElement("cfdi", "Retencion", "http://www.sat.gob.mx/cfd/3")
                    cfdi_impuestoRetención = Document.CreateAttribute("impuesto")
                    cfdi_impuestoRetención.Value = Impuestos.ImpuestoRetenciones(i)
                    et_Retención.Attributes.Append(cfdi_impuestoRetención)
                    cfdi_importeRetención = Document.CreateAttribute("importe")
                    cfdi_importeRetención.Value = Impuestos.ImporteRetenciones(i)
                    et_Retención.Attributes.Append(cfdi_importeRetención)

                    et_Retenciones.AppendChild(et_Retención)
                Next
                et_impuestos.AppendChild(et_Retenciones)
            End If
            If Impuestos.IsReadAt Then
                et_Traslados = Document.CreateElement("cfdi", "Traslados", "http://www.sat.gob.mx/cfd/3")
                ' The bound comes from ImporteTraslados, while the loop also reads
                ' ImpuestoTraslados and TasaTraslados. AgregarImpuestosTrasladados resizes all
                ' three together, so they share one length and one index per traslado.
                For i = 1 To Impuestos.ImporteTraslados.Length - 1
                    et_Traslado = Document.CreateElement("cfdi", "Traslado", "http://www.sat.gob.mx/cfd/3")
                    cfdi_impuestoTraslado = Document.CreateAttribute("impuesto")
                    cfdi_impuestoTraslado.Value = Impuestos.ImpuestoTraslados(i)
                    et_Traslado.Attributes.Append(cfdi_impuestoTraslado)
                    cfdi_tasaTraslado = Document.CreateAttribute("tasa")
                    cfdi_tasaTraslado.Value = Impuestos.TasaTraslados(i)
                    et_Traslado.Attributes.Append(cfdi_tasaTraslado)
                    cfdi_importeTraslado = Document.CreateAttribute("importe")
                    cfdi_importeTraslado.Value = Impuestos.ImporteTraslados(i)
                    et_Traslado.Attributes.Append(cfdi_importeTraslado)
                    et_Traslados.AppendChild(et_Traslado)
                Next
                et_impuestos.AppendChild(et_Traslados)
            End If
        End If
        ' The Impuestos element is appended even when it has no attributes or children, which is
        ' the case when Habilitar_Impuestos is False.
        et_Comprobante.AppendChild(et_impuestos)
        'Complemento
        If Complementos.ValueAt = True Then
            ' One child is added per IsType entry from index 1, in the order the complements were
            ' added. The namespaces for these children were declared on the root in the first
            ' complement loop.
            et_Complemento = Document.CreateElement("cfdi", "Complemento", "http://www.sat.gob.mx/cfd/3")
            If Complementos.IsType.Length >= 2 Then
                For j = 1 To Complementos.IsType.Length - 1
                    ' Value returns the complement array, and entry j is a resComplementos record
                    ' in which only the field matching IsType(j) was assigned.
                    resComplemento = Complementos.Value(j)
                    Select Case Complementos.IsType(j)
                        Case 0
                            Nodo_Donatarias = resComplemento.vDonatarias
                            ET_Donatarias = Document.CreateElement("donat", "Donatarias", "http://www.sat.gob.mx/donat")
                            DONAT_version = Document.CreateAttribute("version")
                            DONAT_version.Value = Nodo_Donatarias.version
                            ET_Donatarias.Attributes.Append(DONAT_version)
                            DONAT_noAutorizacion = Document.CreateAttribute("noAutorizacion")
                            DONAT_noAutorizacion.Value = Nodo_Donatarias.noAutorizacion
                            ET_Donatarias.Attributes.Append(DONAT_noAutorizacion)
                            DONAT_fechaAutorizacion = Document.CreateAttribute("fechaAutorizacion")
                            ' fechaAutorizacion is written as a date only. CFDiaCadena formats it
                            ' the same way.
                            DONAT_fechaAutorizacion.Value = Format(Nodo_Donatarias.fechaAutorizacion, "yyyy-MM-dd")
                            ET_Donatarias.Attributes.Append(DONAT_fechaAutorizacion)
                            DONAT_leyenda = Document.CreateAttribute("leyenda")
                            DONAT_leyenda.Value = Nodo_Donatarias.leyenda
                            ET_Donatarias.Attributes.Append(DONAT_leyenda)
                            et_Complemento.AppendChild(ET_Donatarias)
                        Case 1
                            Nodo_Divisas = resComplemento.vDivisas
                            ET_Divisas = Document.CreateElement("divisas", "Divisas", "http://www.sat.gob.mx/divisas")
                            DIVISAS_version = Document.CreateAttribute("version")
                            DIVISAS_version.Value = Nodo_Divisas.version
                            ET_Divisas.Attributes.Append(DIVISAS_version)
                            DIVISAS_tipoOperacion = Document.CreateAttribute("tipoOperacion")
                            DIVISAS_tipoOperacion.Value = Nodo_Divisas.tipoOperacion
                            ET_Divisas.Attributes.Append(DIVISAS_tipoOperacion)
                            et_Complemento.AppendChild(ET_Divisas)
                        Case 2
                            ' TotaldeRetenciones and TotaldeTraslados are running sums kept by
                            ' ImpuestosLocales32 as each entry is added, so they are written here
                            ' without recomputation. Each retention and each transfer becomes its
                            ' own RetencionesLocales or TrasladosLocales element, read from
                            ' parallel arrays starting at slot 1. Retentions are written first,
                            ' then transfers.
                            Nodo_ImpLocal = resComplemento.vImpLocal
                            ET_ImpLocal = Document.CreateElement("implocal", "ImpuestosLocales", "http://www.sat.gob.mx/implocal")
                            implocal_version = Document.CreateAttribute("version")
                            implocal_version.Value = Nodo_ImpLocal.version
                            ET_ImpLocal.Attributes.Append(implocal_version)
                            implocal_TotaldeRetenciones = Document.CreateAttribute("TotaldeRetenciones")
                            implocal_TotaldeRetenciones.Value = Nodo_ImpLocal.TotaldeRetenciones
                            ET_ImpLocal.Attributes.Append(implocal_TotaldeRetenciones)
                            implocal_TotaldeTraslados = Document.CreateAttribute("TotaldeTraslados")
                            implocal_TotaldeTraslados.Value = Nodo_ImpLocal.TotaldeTraslados
                            ET_ImpLocal.Attributes.Append(implocal_TotaldeTraslados)
                            For i = 1 To Nodo_ImpLocal.ImportedeRetencion.Length - 1
                                ET_RetencionLocal = Document.CreateElement("implocal", "RetencionesLocales", "http://www.sat.gob.mx/implocal")
                                IMPLOCAL_ImpLocRetenido = Document.CreateAttribute("ImpLocRetenido")
                                IMPLOCAL_ImpLocRetenido.Value = Nodo_ImpLocal.ImpuestodeRetencion(i)
                                ET_RetencionLocal.Attributes.Append(IMPLOCAL_ImpLocRetenido)
                                IMPLOCAL_TasadeRetencion = Document.CreateAttribute("TasadeRetencion")
                                IMPLOCAL_TasadeRetencion.Value = Nodo_ImpLocal.TasadeRetencion(i)
                                ET_RetencionLocal.Attributes.Append(IMPLOCAL_TasadeRetencion)
                                IMPLOCAL_Importe = Document.CreateAttribute("Importe")
                                IMPLOCAL_Importe.Value = Nodo_ImpLocal.ImportedeRetencion(i)
                                ET_RetencionLocal.Attributes.Append(IMPLOCAL_Importe)
                                ET_ImpLocal.AppendChild(ET_RetencionLocal)
                            Next
                            For i = 1 To Nodo_ImpLocal.ImportedeTraslado.Length - 1
                                ET_TrasladoLocal = Document.CreateElement("implocal", "TrasladosLocales", "http://www.sat.gob.mx/implocal")
                                IMPLOCAL_ImpLocTrasladado = Document.CreateAttribute("ImpLocTrasladado")
                                IMPLOCAL_ImpLocTrasladado.Value = Nodo_ImpLocal.ImpuestodeTraslado(i)
                                ET_TrasladoLocal.Attributes.Append(IMPLOCAL_ImpLocTrasladado)
                                IMPLOCAL_TasadeTraslado = Document.CreateAttribute("TasadeTraslado")
                                IMPLOCAL_TasadeTraslado.Value = Nodo_ImpLocal.TasadeTraslado(i)
                                ET_TrasladoLocal.Attributes.Append(IMPLOCAL_TasadeTraslado)
                                IMPLOCAL_TasadeImporte = Document.CreateAttribute("Importe")
                                IMPLOCAL_TasadeImporte.Value = Nodo_ImpLocal.ImportedeTraslado(i)
                                ET_TrasladoLocal.Attributes.Append(IMPLOCAL_TasadeImporte)
                                ET_ImpLocal.AppendChild(ET_TrasladoLocal)
                            Next
                            et_Complemento.AppendChild(ET_ImpLocal)
                    End Select
                Next
            End If
            et_Comprobante.AppendChild(et_Complemento)
        End If

        ' The root is attached to the document only after its whole subtree is built, and it
        ' follows the declaration. Save serializes the document into the memory stream, and
        ' ToArray copies out every byte written.
        Document.AppendChild(et_Comprobante)
        Doc_MemoryStream = New System.IO.MemoryStream
        Document.Save(Doc_MemoryStream)
        Return Doc_MemoryStream.ToArray()
    End Function

#End Region

    ''' <summary>
    ''' Builds the pipe-separated string of the invoice values. It starts with "||3.2", prefixes
    ''' each present value with "|", and closes with "||"; an absent optional field adds neither a
    ''' value nor a separator. For example, a tipo of ingreso, no condicionesDePago, subTotal 100,
    ''' no descuento, TipoCambio or Moneda, and total 116 give
    ''' "||3.2|&lt;fecha&gt;|ingreso|&lt;formaDePago&gt;|100|116|&lt;metodoDePago&gt;|&lt;LugarExpedicion&gt;|"
    ''' followed by the Emisor data.
    ''' </summary>
    Private Function CFDiaCadena(ByVal Comprobante As CFDI32.Comprobante32, _
                                 ByVal Emisor As CFDI32.Emisor32, _
                                 ByVal Receptor As CFDI32.Receptor32, _
                                 ByVal Conceptos As CFDI32.Conceptos32, _
                                 ByVal Complementos As CFDI32.Complementos32, _
                                 ByVal Habilitar_Impuestos As Boolean, _
                                 ByVal Impuestos As CFDI32.Impuestos32) As String
        Dim CadenaOriginal As String = ""
        Dim indiceConcepto As Integer
        Dim indiceRegimen As Integer
        Dim indiceImpuesto As Integer
        Dim indicePedimento As Integer
        Dim resConcepto As CFDI32.Conceptos32.resConcepto
        Dim Nodo_Domicilio As CFDI32.Receptor32.Domicilio32
        Dim Nodo_DomicilioFiscal As CFDI32.Emisor32.DomicilioFiscal32
        Dim Nodo_ExpedidoEn As CFDI32.Emisor32.ExpedidoEn32
        Dim Nodo_Regimen As CFDI32.Emisor32.RegimenFiscal32
        Dim Nodo_InformacionAduanera As CFDI32.Conceptos32.InformacionAduanera32
        Dim Nodo_CuentaPredial As CFDI32.Conceptos32.CuentaPredial32
        Dim Nodo_InstitucionEducativa As CFDI32.Conceptos32.InstitucionEducativa32
        Dim resComplemento As Complementos32.resComplementos
        Dim Nodo_Donatarias As CFDI32.Complementos32.Donatarias32
        Dim Nodo_Divisas As CFDI32.Complementos32.Divisas32
        Dim indiceComplemento As Integer
        Dim Nodo_ImpLocal As CFDI32.Complementos32.ImpuestosLocales32
        'Declarar Comprobante------------------------------------------------------------------------------------------------------------------------
        CadenaOriginal &= "||3.2"
        ' Same date-and-time pattern as the fecha attribute in CFDiaXML.
        CadenaOriginal &= "|" & Format(Comprobante.fecha, "yyyy-MM-ddTHH:mm:ss")
        CadenaOriginal &= "|" & Comprobante.tipoDeComprobante.ToString
        CadenaOriginal &= "|" & Comprobante.formaDePago
        ' The optional-field tests from here on mirror the attribute tests in CFDiaXML for the
        ' fields both include. A change to one test needs the matching change in the other method.
        If Comprobante.condicionesDePago.Length >= 1 Then
            CadenaOriginal &= "|" & Comprobante.condicionesDePago
        End If
        ' & converts the Double to text implicitly. The same applies to every amount appended
        ' below.
        CadenaOriginal &= "|" & Comprobante.subTotal
        ' A descuento of -1 means "not given" and is skipped, while a descuento of 0 appends "|0".
        If Comprobante.descuento >= 0 Then
            CadenaOriginal &= "|" & Comprobante.descuento
        End If
        If Comprobante.TipoCambio.Length >= 1 Then
            CadenaOriginal &= "|" & Comprobante.TipoCambio
        End If
        If Comprobante.Moneda.Length >= 1 Then
            CadenaOriginal &= "|" & Comprobante.Moneda
        End If
        CadenaOriginal &= "|" & Comprobante.total
        CadenaOriginal &= "|" & Comprobante.metodoDePago
        CadenaOriginal &= "|" & Comprobante.LugarExpedicion
        If Comprobante.NumCtaPago.Length >= 1 Then
            CadenaOriginal &= "|" & Comprobante.NumCtaPago
        End If
        If Comprobante.FolioFiscalOrig.Length >= 1 Then
            CadenaOriginal &= "|" & Comprobante.FolioFiscalOrig
        End If
        ' Same sentinel test as in CFDiaXML: the date is appended only when it is later than
        ' Nuevo's default.
        If Comprobante.FechaFolioFiscalOrig > "1/1/1991" Then
            CadenaOriginal &= "|" & Format(Comprobante.FechaFolioFiscalOrig, "yyyy-MM-ddTHH:mm:ss")
        End If
        If Comprobante.MontoFolioFiscalOrig >= 0 Then
            CadenaOriginal &= "|" & Comprobante.MontoFolioFiscalOrig
        End If
        'Emisor--------------------------------------------------------------------------------------------------------------------------------------
        CadenaOriginal &= "|" & Emisor.rfc
        If Emisor.nombre.Length >= 1 Then
            CadenaOriginal &= "|" & Emisor.nombre
        End If
        ' Same flag and the same mandatory fields as the DomicilioFiscal element in CFDiaXML.
        ' calle, municipio, estado, pais and codigoPostal are appended unconditionally.
        If Emisor.ValueAt = True Then
            Nodo_DomicilioFiscal = Emisor.ReadAt
            CadenaOriginal &= "|" & Nodo_DomicilioFiscal.calle
            If Nodo_DomicilioFiscal.noExterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_DomicilioFiscal.noExterior
            End If
            If Nodo_DomicilioFiscal.noInterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_DomicilioFiscal.noInterior
            End If
            If Nodo_DomicilioFiscal.colonia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_DomicilioFiscal.colonia
            End If
            If Nodo_DomicilioFiscal.localidad.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_DomicilioFiscal.localidad
            End If
            If Nodo_DomicilioFiscal.referencia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_DomicilioFiscal.referencia
            End If
            CadenaOriginal &= "|" & Nodo_DomicilioFiscal.municipio
            CadenaOriginal &= "|" & Nodo_DomicilioFiscal.estado
            CadenaOriginal &= "|" & Nodo_DomicilioFiscal.pais
            CadenaOriginal &= "|" & Nodo_DomicilioFiscal.codigoPostal
        End If
        ' Only pais is unconditional for ExpedidoEn, matching the XML.
        If Emisor.Value = True Then
            Nodo_ExpedidoEn = Emisor.Read
            If Nodo_ExpedidoEn.calle.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.calle
            End If
            If Nodo_ExpedidoEn.noExterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.noExterior
            End If
            If Nodo_ExpedidoEn.noInterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.noInterior
            End If
            If Nodo_ExpedidoEn.colonia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.colonia
            End If
            If Nodo_ExpedidoEn.localidad.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.localidad
            End If
            If Nodo_ExpedidoEn.referencia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.referencia
            End If
            If Nodo_ExpedidoEn.municipio.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.municipio
            End If
            If Nodo_ExpedidoEn.estado.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.estado
            End If
            CadenaOriginal &= "|" & Nodo_ExpedidoEn.pais
            If Nodo_ExpedidoEn.codigoPostal.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_ExpedidoEn.codigoPostal
            End If
        End If
        ' Slot 0 is unused, so regimes A and B stored as {unused, A, B} append "|A|B".
        Nodo_Regimen = Emisor.ReadValue
        For indiceRegimen = 1 To Nodo_Regimen.Regimen.Length - 1
            CadenaOriginal &= "|" & Nodo_Regimen.Regimen(indiceRegimen)
        Next
        'Receptor------------------------------------------------------------------------------------------------------------------------------------
        CadenaOriginal &= "|" & Receptor.rfc
        If Receptor.nombre.Length >= 1 Then
            CadenaOriginal &= "|" & Receptor.nombre
        End If
        If Receptor.Value = True Then
            Nodo_Domicilio = Receptor.Read
            If Nodo_Domicilio.calle.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.calle
            End If
            If Nodo_Domicilio.noExterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.noExterior
            End If
            If Nodo_Domicilio.noInterior.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.noInterior
            End If
            If Nodo_Domicilio.colonia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.colonia
            End If
            If Nodo_Domicilio.localidad.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.localidad
            End If
            If Nodo_Domicilio.referencia.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.referencia
            End If
            If Nodo_Domicilio.municipio.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.municipio
            End If
            If Nodo_Domicilio.estado.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.estado
            End If
            CadenaOriginal &= "|" & Nodo_Domicilio.pais
            If Nodo_Domicilio.codigoPostal.Length >= 1 Then
                CadenaOriginal &= "|" & Nodo_Domicilio.codigoPostal
            End If
        End If
        'Conceptos-----------------------------------------------------------------------------------------------------------------------------------
        For indiceConcepto = 0 To Conceptos.Count - 1
            ' Conceptos are visited in insertion order, the same order used for the cfdi:Concepto
            ' elements.
            resConcepto = Conceptos.Read(indiceConcepto)
            CadenaOriginal &= "|" & resConcepto.cantidad
            CadenaOriginal &= "|" & resConcepto.unidad
            If resConcepto.noIdentificacion.Length >= 1 Then
                CadenaOriginal &= "|" & resConcepto.noIdentificacion
            End If
            CadenaOriginal &= "|" & resConcepto.descripcion
            CadenaOriginal &= "|" & resConcepto.valorUnitario
            CadenaOriginal &= "|" & resConcepto.importe
            If resConcepto.ia = True Then
                Nodo_InformacionAduanera = resConcepto.InformacionAduanera
                For indicePedimento = 1 To Nodo_InformacionAduanera.numero.Length - 1
                    ' Same pedimento filter as the XML: a non-empty numero and a fecha that passes
                    ' IsDate, then numero, the date-only fecha and an optional aduana.
                    If IsDate(Nodo_InformacionAduanera.fecha(indicePedimento)) And Nodo_InformacionAduanera.numero(indicePedimento) <> "" Then
                        CadenaOriginal &= "|" & Nodo_InformacionAduanera.numero(indicePedimento)
                        CadenaOriginal &= "|" & Format(Nodo_InformacionAduanera.fecha(indicePedimento), "yyyy-MM-dd")
                        If Nodo_InformacionAduanera.aduana(indicePedimento) <> "" Then
                            CadenaOriginal &= "|" & Nodo_InformacionAduanera.aduana(indicePedimento)
                        End If
                    End If
                Next
            End If
            If resConcepto.cp = True Then
                Nodo_CuentaPredial = resConcepto.CuentaPredial
                If Nodo_CuentaPredial.numero <> "" Then
                    CadenaOriginal &= "|" & Nodo_CuentaPredial.numero
                End If
            End If
            ' The school values are appended in the same order as the instEducativas attributes:
            ' version, nombreAlumno, CURP, nivelEducativo, autRVOE, then rfcPago when it is
            ' present.
            If resConcepto.iedu = True Then
                Nodo_InstitucionEducativa = resConcepto.InstitucionEducativa
                If Nodo_InstitucionEducativa.nombreAlumno <> "" Then
                    CadenaOriginal &= "|" & Nodo_InstitucionEducativa.version
                    CadenaOriginal &= "|" & Nodo_InstitucionEducativa.nombreAlumno
                    CadenaOriginal &= "|" & Nodo_InstitucionEducativa.CURP
                    CadenaOriginal &= "|" & Nodo_InstitucionEducativa.nivelEducativo
                    CadenaOriginal &= "|" & Nodo_InstitucionEducativa.autRVOE
                    If Nodo_InstitucionEducativa.rfcPago = "" Then
                    Else
                        CadenaOriginal &= "|" & Nodo_InstitucionEducativa.rfcPago
                    End If
                End If
            End If
        Next
        'Impuestos
        If Habilitar_Impuestos = True Then
            ' Each retención adds its impuesto and importe, and the total comes after all of them.
            ' For ISR 10 and IVA 5 this appends "|ISR|10|IVA|5|15".
            If Impuestos.IsRead Then
                For indiceImpuesto = 1 To Impuestos.ImpuestoRetenciones.Length - 1
                    CadenaOriginal &= "|" & Impuestos.ImpuestoRetenciones(indiceImpuesto)
                    CadenaOriginal &= "|" & Impuestos.ImporteRetenciones(indiceImpuesto)
                Next
                CadenaOriginal &= "|" & Impuestos.totalImpuestosRetenidos
            End If
            ' Each traslado adds impuesto, tasa and importe, followed by
            ' totalImpuestosTrasladados. ImpuestoTraslados gives the bound, and its length matches
            ' the other two traslado arrays.
            If Impuestos.IsReadAt Then
                For indiceImpuesto = 1 To Impuestos.ImpuestoTraslados.Length - 1
                    CadenaOriginal &= "|" & Impuestos.ImpuestoTraslados(indiceImpuesto)
                    CadenaOriginal &= "|" & Impuestos.TasaTraslados(indiceImpuesto)
                    CadenaOriginal &= "|" & Impuestos.ImporteTraslados(indiceImpuesto)
                Next
                CadenaOriginal &= "|" & Impuestos.totalImpuestosTrasladados
            End If
        End If
        ' Complements are visited in the same IsType order as in CFDiaXML. Each one appends its
        ' version first, then its own fields.
        If Complementos.ValueAt = True Then
            If Complementos.IsType.Length >= 2 Then
                For indiceComplemento = 1 To Complementos.IsType.Length - 1
                    resComplemento = Complementos.Value(indiceComplemento)
                    Select Case Complementos.IsType(indiceComplemento)
                        Case 0
                            Nodo_Donatarias = resComplemento.vDonatarias
                            CadenaOriginal &= "|" & Nodo_Donatarias.version
                            CadenaOriginal &= "|" & Nodo_Donatarias.noAutorizacion
                            CadenaOriginal &= "|" & Format(Nodo_Donatarias.fechaAutorizacion, "yyyy-MM-dd")
                            CadenaOriginal &= "|" & Nodo_Donatarias.leyenda
                        Case 1
                            Nodo_Divisas = resComplemento.vDivisas
                            CadenaOriginal &= "|" & Nodo_Divisas.version
                            CadenaOriginal &= "|" & Nodo_Divisas.tipoOperacion
                        Case 2
                            Nodo_ImpLocal = resComplemento.vImpLocal
                            CadenaOriginal &= "|" & Nodo_ImpLocal.version
                            CadenaOriginal &= "|" & Nodo_ImpLocal.TotaldeRetenciones
                            CadenaOriginal &= "|" & Nodo_ImpLocal.TotaldeTraslados
                            'Retenciones
                            For indiceImpuestoLocal As Integer = 1 To Nodo_ImpLocal.ImportedeRetencion.Length - 1
                                CadenaOriginal &= "|" & Nodo_ImpLocal.ImpuestodeRetencion(indiceImpuestoLocal)
                                CadenaOriginal &= "|" & Nodo_ImpLocal.TasadeRetencion(indiceImpuestoLocal)
                                CadenaOriginal &= "|" & Nodo_ImpLocal.ImportedeRetencion(indiceImpuestoLocal)
                            Next
                            'Traslados
                            For indiceImpuestoLocal As Integer = 1 To Nodo_ImpLocal.ImportedeTraslado.Length - 1
                                CadenaOriginal &= "|" & Nodo_ImpLocal.ImpuestodeTraslado(indiceImpuestoLocal)
                                CadenaOriginal &= "|" & Nodo_ImpLocal.TasadeTraslado(indiceImpuestoLocal)
                                CadenaOriginal &= "|" & Nodo_ImpLocal.ImportedeTraslado(indiceImpuestoLocal)
                            Next
                    End Select
                Next
            End If
        End If
        ' The closing "||" is appended after the last value, mirroring the opening "||".
        CadenaOriginal &= "||"
        Return (CadenaOriginal)
    End Function
End Class
