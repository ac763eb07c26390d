' Downloads an individual's tax data for fiscal years 2013 to 2024 using a certificate, saves the
' reply and ends the process with its status. The year selects the endpoint: from 2015 the NIF and
' flags go in the query string, while 2013 and 2014 send them as encoded form parameters that
' include the surname. For 2015 to 2024 the reply must contain a year-specific marker, and 2013,
' 2014 and any other year go through the older tag-based parsers. Success saves the data file and
' exits 0; failure saves an error file, or logs the exception, and exits -1.
Partial Module DatosFiscales
    Public Sub ObtenerDatosFiscalesByCert(psAnoFiscal As Integer, psNIFCIFAsesor As String, psNIFCIF As String, psApellido As String, psDirectorio As String)
        Dim oService As New RemotePost
        Dim strResult As String

        Select Case psAnoFiscal
            Case 2013
                oService.Url = "https://www4.agenciatributaria.gob.es/es13/l/pt1vptlink1v"
            Case 2014
                oService.Url = "https://www1.agenciatributaria.gob.es/es13/l/pt6hptlink6h"
            Case 2015
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D152/SvDesDF15Pwe"
                ' Only 2015 also adds language and fiscal-year values, so year 2015 with NIF X
                ' ends in "?nif=X&pdp=S&idi=es&ejf=2015", while later years stop after "&pdp=S".
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S&idi=es&ejf=" & psAnoFiscal
            Case 2016
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D162/SvDesDF16Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2017
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D172/SvDesDF17Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2018
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF18Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2019
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF19Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2020
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF20Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2021
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF21Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2022
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF22Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2023
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF23Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
            Case 2024
                oService.Url = "https://www1.agenciatributaria.gob.es/wlpl/DFPA-D182/SvDesDF24Pei"
                oService.Url &= "?nif=" & psNIFCIF & "&pdp=S"
        End Select

        ' The two oldest endpoints get no query string, so every value goes in the form body,
        ' including the surname and the empty REF and DIR fields.
        If psAnoFiscal = 2013 Or psAnoFiscal = 2014 Then
            oService.AddParamEncoded("MIC", "PIC")
            oService.AddParamEncoded("IDI", "ES")
            oService.AddParamEncoded("PDP", "S")
            oService.AddParamEncoded("EJF", psAnoFiscal)
            oService.AddParamEncoded("NIF", psNIFCIF)
            oService.AddParamEncoded("APE", psApellido)
            oService.AddParamEncoded("REF", "")
            oService.AddParamEncoded("DIR", "")
            oService.AddParamEncoded("FIN", "F")
        End If
        ' The taxpayer's NIF is passed when it equals the advisor's, otherwise the advisor's NIF
        ' is passed. The saved files below are still always named by the taxpayer's NIF.
        If psNIFCIFAsesor = psNIFCIF Then
            strResult = oService.PostWithCertDF(psNIFCIF)
        Else
            strResult = oService.PostWithCertDF(psNIFCIFAsesor)
        End If

        Try
            ' From 2015 to 2024 a reply succeeds only if it contains "0DDFF" followed by the year,
            ' e.g. a 2020 reply must contain "0DDFF2020". The reply text is saved as it came.
            Select Case psAnoFiscal
                Case 2015
                    If strResult.IndexOf("0DDFF2015") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2016
                    If strResult.IndexOf("0DDFF2016") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2017
                    If strResult.IndexOf("0DDFF2017") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2018
                    If strResult.IndexOf("0DDFF2018") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2019
                    If strResult.IndexOf("0DDFF2019") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2020
                    If strResult.IndexOf("0DDFF2020") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2021
                    If strResult.IndexOf("0DDFF2021") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2022
                    If strResult.IndexOf("0DDFF2022") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2023
                    If strResult.IndexOf("0DDFF2023") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                Case 2024
                    If strResult.IndexOf("0DDFF2024") <> -1 Then
                        Funciones.GuardaFicheroDFP(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    Else
                        Funciones.GuardaFicheroError(strResult, psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    End If
                ' Reached for 2013, 2014 and any year without its own case. A reply without the
                ' "<FIC>" tag counts as a rejection and its errors are pulled out by
                ' ParseErroresDF_2013; otherwise ParseDF_2013 extracts the data before saving.
                Case Else
                    If strResult.IndexOf("<FIC>") = -1 Then
                        Funciones.GuardaFicheroError(Funciones.ParseErroresDF_2013(strResult), psDirectorio, psNIFCIF)
                        Environment.Exit(-1)
                    Else
                        Funciones.GuardaFicheroDFP(Funciones.ParseDF_2013(strResult), psDirectorio, psNIFCIF)
                        Environment.Exit(0)
                    End If
            End Select
        Catch ex As Exception
            ' Only failures in checking or saving the reply land here, because the post itself
            ' runs before this Try.
            EscribirLog(ex.ToString)
            Environment.Exit(-1)
        End Try

    End Sub
End Module
