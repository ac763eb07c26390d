' Downloads a company's tax data for fiscal years 2019 to 2022 and ends the process with the
' outcome. The year picks the endpoint, and the request is posted with a certificate chosen by
' comparing NIFs. The reply is then checked for a year-specific marker. A match is saved as the
' data file and exits 0; anything else is saved as an error file and exits -1. Any exception
' raised while checking or saving is logged and also exits -1.
Imports Newtonsoft.Json

Module DatosFiscaleSociedades
    Sub ObtenerDatosFiscales(psAnoFiscal As Integer, psNIFCIFAsesor As String, psNIFCIF As String, psDirectorio As String)
        Dim oService As New RemotePost
        Dim strResult As String = ""

        ' Each year adds only the company NIF as a query string, e.g. year 2021 with NIF X gives
        ' the 2021 endpoint followed by "?nif=X".
        Select Case psAnoFiscal
            Case 2019
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/IIIC-DFIS/DesSocDF19Pei"
                oService.Url &= "?nif=" & psNIFCIF
            Case 2020
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/IIIC-DFIS/DesSocDF20Pei"
                oService.Url &= "?nif=" & psNIFCIF
            Case 2021
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/IIIC-DFIS/DesSocDF21Pei"
                oService.Url &= "?nif=" & psNIFCIF
            Case 2022
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/IIIC-DFIS/DesSocDF22Pei"
                oService.Url &= "?nif=" & psNIFCIF
        End Select

        ' When the advisor and the company share a NIF, the company's NIF is passed; otherwise the
        ' advisor's is passed. Either way, the output files below are named after the company NIF.
        If psNIFCIFAsesor = psNIFCIF Then
            strResult = oService.PostWithCertDF(psNIFCIF)
        Else
            strResult = oService.PostWithCertDF(psNIFCIFAsesor)
        End If

        Try
            ' Only 2019 to 2022 are checked here. Any other year matches no case, so the method
            ' returns to its caller without saving or exiting.
            Select Case psAnoFiscal
                Case 2019
                    If strResult.IndexOf("0DFIS2019") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2020
                    If strResult.IndexOf("0DFIS2020") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2021
                    If strResult.IndexOf("0DFIS2021") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2022
                    If strResult.IndexOf("0DFIS2022") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
            End Select
        Catch ex As Exception
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try
    End Sub

End Module
