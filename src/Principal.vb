' Reads the command line, picks an action from the first argument after the executable path, and
' passes the remaining arguments by position to the module that handles that action. Each action
' accepts only an exact argument count. Most validation and presentation actions also need the
' year argument to be at least 2021. Validation actions first clear earlier validation error files
' and then call the validator. A rejected start is written to the log and ends with exit code -9,
' and a run that returns normally ends with exit code 0.
Imports System.Reflection


Module Principal

    ''' <summary>
    ''' Entry point. Every branch either calls exactly one handler or logs and exits. No handler
    ''' result is inspected, so the exit code reflects only the argument checks and any uncaught
    ''' exception, not the outcome of the work.
    ''' </summary>
    Sub Main()
        Dim argumentos() As String
        ' GetCommandLineArgs puts the executable path at index 0, so the action is at index 1 and
        ' its parameters start at index 2. Every count checked below includes those two leading
        ' elements.
        argumentos = System.Environment.GetCommandLineArgs()
        ' A length of 1 means no action was given. Without this check, reading argumentos(1) in
        ' the Select Case would throw IndexOutOfRangeException.
        If argumentos.GetLength(0) = 1 Then
            EscribirLog("Arranque fallido. Faltan parámetros")
            Environment.Exit(-9)
        End If
        ' CrearLog runs only once at least one argument is known to be present, and before any
        ' action branch writes to the log.
        CrearLog()
        ' ToUpper makes the action match without regard to case, so vnif and VNIF pick the same
        ' branch.
        Select Case argumentos(1).ToUpper
            Case "VNIF"
                ' Three elements are the executable path, the action and the single value handed
                ' to VerificaNIF.Verificar.
                If argumentos.GetLength(0) = 3 Then
                    VerificaNIF.Verificar(argumentos(2))
                Else
                    EscribirLog("VNIF - Arranque fallido. Parámetros incorrectos")
                    ' Without this exit the flow would fall through to Environment.Exit(0) and
                    ' report success for a rejected start. Every Else branch below relies on the
                    ' same exit.
                    Environment.Exit(-9)
                End If
            Case "DFREF"
                ' Eight elements means six parameters, argumentos(2) to argumentos(7), passed in
                ' the same order to ObtenerDatosFiscalesByRef.
                If argumentos.GetLength(0) = 8 Then
                    DatosFiscales.ObtenerDatosFiscalesByRef(argumentos(2), argumentos(3), argumentos(4), argumentos(5), argumentos(6), argumentos(7))
                Else
                    EscribirLog("DFRef - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If

            Case "DFCERT"
                ' DFCERT takes one parameter fewer than DFREF: 7 elements, with argumentos(2) to
                ' argumentos(6) passed in order.
                If argumentos.GetLength(0) = 7 Then
                    DatosFiscales.ObtenerDatosFiscalesByCert(argumentos(2), argumentos(3), argumentos(4), argumentos(5), argumentos(6))
                Else
                    EscribirLog("DFCert - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "DFSOC"
                ' Six elements give four parameters, argumentos(2) to argumentos(5), for
                ' DatosFiscaleSociedades.ObtenerDatosFiscales.
                If argumentos.GetLength(0) = 6 Then
                    DatosFiscaleSociedades.ObtenerDatosFiscales(argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("DFSOC - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VALINF"
                ' The validation error files are deleted only once the count and year are
                ' accepted. AndAlso reads the year only when the count is right; argumentos(2) is
                ' converted to a number for the comparison, so a non-numeric year throws
                ' InvalidCastException instead of reaching the Else branch with exit code -9.
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    ' Uses the same argumentos(3) that Informativas.Validar receives as its second
                    ' argument, so the files cleared match the path the validation works with.
                    BorrarFicherosErrorValidacion(argumentos(3))
                    Informativas.Validar(argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VALINF - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRETGVI"
                If argumentos.GetLength(0) = 5 Then
                    ' PRETGVI has no year check; only the count of 5 elements is tested. Three
                    ' parameters go to PresentarTGVI, followed by a constant fourth argument.
                    Informativas.PresentarTGVI(argumentos(2), argumentos(3), argumentos(4), "")
                Else
                    EscribirLog("PRETGVI - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL714"
                ' For example, VAL714 2021 A B gives 5 elements and 2021 passes the >= 2021 test.
                ' With 2020 the same line logs the rejection and exits with -9.
                If argumentos.GetLength(0) = 5 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(3))
                    ' The model number 714 is fixed by the branch. The literal "0A" goes where the
                    ' models with 6 elements pass argumentos(3), so Validar always receives five
                    ' arguments.
                    Modelos2021.Validar(714, argumentos(2), "0A", argumentos(3), argumentos(4))
                Else
                    EscribirLog("VAL714 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE714"
                ' Presentation needs one more parameter than VAL714: 6 elements against 5.
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    ' This call is the same in every PRE branch for models. No model number is
                    ' passed, so Presentar receives only the year and argumentos(3) to
                    ' argumentos(5). The action name changes nothing but the log message when the
                    ' start is rejected.
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE714 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL100"
                If argumentos.GetLength(0) = 5 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(3))
                    ' Same shape as VAL714: 5 elements, the fixed "0A", and error files cleared
                    ' from argumentos(3) before validation.
                    Modelos2021.Validar(100, argumentos(2), "0A", argumentos(3), argumentos(4))
                Else
                    EscribirLog("VAL100 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE100"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE100 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL111"
                ' Models with 6 elements take argumentos(3) as an extra parameter. The path whose
                ' error files are cleared therefore moves to argumentos(4), which is also the
                ' fourth argument of Validar.
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' For example, VAL111 2022 X P F gives 6 elements.
                    ' BorrarFicherosErrorValidacion(P) runs first, then Validar receives 111,
                    ' 2022, X, P and F in that order.
                    Modelos2021.Validar(111, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL111 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE111"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE111 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If

            Case "VAL115"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Same pattern as VAL111, with the model number fixed at 115 and the cleared
                    ' path taken from argumentos(4).
                    Modelos2021.Validar(115, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL115 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE115"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE115 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL123"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 123 follows the 6-element pattern: argumentos(3) is passed through,
                    ' and argumentos(4) is both the cleared path and the fourth argument of
                    ' Validar.
                    Modelos2021.Validar(123, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL123 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE123"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE123 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL130"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 130 uses the same positions as VAL111. Only the number passed first to
                    ' Validar differs.
                    Modelos2021.Validar(130, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL130 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE130"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE130 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL131"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 131 uses the same positions as VAL130.
                    Modelos2021.Validar(131, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL131 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE131"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE131 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL200"
                ' This path comes from argumentos(3), matching VAL714 and VAL100 rather than the
                ' other periodic models, with the same 5 elements.
                If argumentos.GetLength(0) = 5 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(3))
                    ' Like VAL714 and VAL100, this branch passes the fixed "0A" in place of a
                    ' command-line value, so VAL200 accepts one parameter fewer than the models
                    ' that take argumentos(3).
                    Modelos2021.Validar(200, argumentos(2), "0A", argumentos(3), argumentos(4))
                Else
                    EscribirLog("VAL200 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE200"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE200 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-9)
                End If
            Case "VAL303"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 303 returns to the 6-element pattern, with argumentos(4) giving both
                    ' the cleared path and the fourth argument of Validar.
                    Modelos2021.Validar(303, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL303 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE303"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE303 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL308"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 308 uses the same argument positions as VAL303.
                    Modelos2021.Validar(308, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL308 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE308"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE308 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL309"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 309 uses the same argument positions as VAL303.
                    Modelos2021.Validar(309, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL309 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE309"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE309 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL216"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 216 uses the same argument positions as VAL303.
                    Modelos2021.Validar(216, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL216 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE216"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE216 - Arranque fallido. Parámetros incorrectoss")
                    Environment.Exit(-9)
                End If
            Case "VAL322"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 322 uses the same argument positions as VAL303.
                    Modelos2021.Validar(322, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL322 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE322"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE322 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL353"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 353 uses the same argument positions as VAL303.
                    Modelos2021.Validar(353, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL353 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE353"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE353 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "VAL390"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    BorrarFicherosErrorValidacion(argumentos(4))
                    ' Model 390 uses the same argument positions as VAL303. It is the last model
                    ' validated through Modelos2021 here.
                    Modelos2021.Validar(390, argumentos(2), argumentos(3), argumentos(4), argumentos(5))
                Else
                    EscribirLog("VAL390 - Arranque fallido. Parámetros incorrectos")
                    Environment.Exit(-9)
                End If
            Case "PRE390"
                If argumentos.GetLength(0) = 6 AndAlso argumentos(2) >= 2021 Then
                    Modelos2021.Presentar(argumentos(2), argumentos(3), argumentos(4), argumentos(5), "")
                Else
                    EscribirLog("PRE390 - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-9)
                End If

            Case "PRELOTES"
                ' PRELOTES has no year check. Its two parameters, argumentos(2) and argumentos(3),
                ' go in order to PreLotes.Procesar.
                If argumentos.GetLength(0) = 4 Then
                    PreLotes.Procesar(argumentos(2), argumentos(3))
                Else
                    EscribirLog("PRELOTES - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-9)
                End If

            Case "RATDOM"
                ' Eight elements are five text parameters, argumentos(2) to argumentos(6), and a
                ' sixth, argumentos(7), that is parsed as a Boolean before the call.
                If argumentos.GetLength(0) = 8 Then
                    Try
                        ' Boolean.Parse accepts only "True" or "False", in any case, and throws
                        ' FormatException otherwise. The exception is logged and the start is
                        ' rejected with exit code -9.
                        Modelo100.RatificacionDomicilio(argumentos(2), argumentos(3), argumentos(4), argumentos(5), argumentos(6), Boolean.Parse(argumentos(7)))
                    Catch ex As Exception
                        ' ex.ToString writes the exception type, message and stack trace to the
                        ' log, not just the message.
                        EscribirLog(ex.ToString)
                        ' The Try covers the RatificacionDomicilio call as well as the parse, so
                        ' any exception thrown inside that call also ends the process with -9
                        ' instead of propagating.
                        Environment.Exit(-9)
                    End Try

                Else
                    EscribirLog("RATDOM - Arranque fallido. Demasiados parámetros")
                    Environment.Exit(-9)
                End If
            Case Else
                ' Reached for any action name not listed above. CrearLog has already run by this
                ' point, so the message goes to the log it created.
                EscribirLog("No se especificó ninguna acción reconocida")
                Environment.Exit(-9)

        End Select

        ' Every action that returns normally ends with 0. Only RATDOM catches exceptions in Main,
        ' so an exception from any other call ends the process before this line.
        Environment.Exit(0)
    End Sub

End Module
