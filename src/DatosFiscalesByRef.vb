' Downloads an individual's tax data using a reference number instead of a certificate, in two
' steps. The first post sends the NIF and a SHA-512 hex digest of the reference to an
' authentication endpoint. On "OK", the two cookies that step returns are replayed on a second
' request to the year's data endpoint. A "TXT" reply is saved as the data file and exits 0. Any
' other reply, or an "ERROR" first step, is saved as an error file and exits -1.
Imports System.Security.Cryptography
Imports System.Text

Partial Module DatosFiscales
    Public Sub ObtenerDatosFiscalesByRef(psAnoFiscal As Integer, psReferencia As String, psNIF As String, psApellido As String, psDirectorio As String, psServidores As String)

        Dim oService As New RemotePost
        ' Both server modes resolve to the same endpoints; only the year decides, with 2024 onward
        ' using the newer validation servlet.
        Select Case psServidores
            Case "REAL"
                If psAnoFiscal >= 2024 Then
                    oService.Url = "https://www2.agenciatributaria.gob.es/wlpl/DABJ-REN0/ValidacionReferenciaServlet"
                Else
                    oService.Url = "https://www2.agenciatributaria.gob.es/wlpl/ADHT-AUTH/AjaxRef"
                End If

            Case "TEST"
                If psAnoFiscal >= 2024 Then
                    oService.Url = "https://www2.agenciatributaria.gob.es/wlpl/DABJ-REN0/ValidacionReferenciaServlet"
                Else
                    oService.Url = "https://www2.agenciatributaria.gob.es/wlpl/ADHT-AUTH/AjaxRef"
                End If
        End Select

        ' The reference is encoded as ISO-8859-15 before hashing. The 64-byte digest becomes 128
        ' uppercase hex characters, two per byte, e.g. a byte of 10 becomes "0A". Only the digest
        ' is sent, never the reference itself.
        Dim referenciaHash As Byte() = SHA512.Create().ComputeHash(Encoding.GetEncoding("iso-8859-15").GetBytes(psReferencia))
        Dim stringBuilder As New StringBuilder
        For i = 0 To referenciaHash.Length - 1
            stringBuilder.Append(referenciaHash(i).ToString("X2"))
        Next

        ' The name of the digest parameter depends on the endpoint chosen above, so this year test
        ' must stay in step with the one that picks the URL.
        If psAnoFiscal >= 2024 Then
            oService.AddParamEncoded("nif", psNIF)
            oService.AddParamEncoded("hnr12", stringBuilder.ToString)
        Else
            oService.AddParamEncoded("nif", psNIF)
            oService.AddParamEncoded("refRenta", stringBuilder.ToString)
            oService.AddParamEncoded("IDIOMA", "I")
        End If

        oService.PostDFAuthServicios(psAnoFiscal)

        ' A return type other than "OK" or "ERROR" matches no case, so the method returns without
        ' writing a file or exiting.
        Select Case oService.TipoDevuelto
            Case "OK"
                Dim oService2 As New RemotePost
                oService2.AddCookie("REFRENTA", oService.Cookie1)
                oService2.AddCookie("REFRENTAV", oService.Cookie2)
                oService2.AddParamEncoded("nif", psNIF)
                oService2.AddParamEncoded("pdp", "S")

                Select Case psAnoFiscal
                    Case 2016
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D162/SvDesDF16Pei"
                    Case 2017
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D172/SvDesDF17Pei"
                    Case 2018
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF18Pei"
                    Case 2019
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF19Pei"
                    Case 2020
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF20Pei"
                    Case 2021
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF21Pei"
                    Case 2022
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF22Pei"
                    Case 2023
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF23Pei"
                    Case 2024
                        oService2.Url = "https://www9.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF24Pei"
                End Select

                oService2.Post()
                If oService2.TipoDevuelto = "TXT" Then
                    Funciones.GuardaFicheroDFP(oService2.RespuestaPostString, psDirectorio, psNIF)
                    Environment.Exit(0)
                Else
                    Funciones.GuardaFicheroError(oService2.RespuestaPostString, psDirectorio, psNIF)
                    Environment.Exit(-1)
                End If
            Case "ERROR"
                Funciones.GuardaFicheroError(oService.RespuestaPostString, psDirectorio, psNIF)
                Environment.Exit(-1)
        End Select

    End Sub

End Module
