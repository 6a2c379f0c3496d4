' Converts a Windows event log record into a flat set of fields for display, with shared helpers
' that read individual values from the record's positional properties. PopolaDati copies the
' record's metadata, looks up a label and task category through Globals, and gets the user from
' GetUserLogFromEvent. GetUserLogFromEvent maps known event IDs to fixed property positions and,
' for any other ID, falls back to GetUserFromMessage, which searches the formatted message text in
' several languages. GetLogonTypeFromEvent and GetEventProperty can be called without an instance.
' Errors are caught, passed to Globals.ScriviTxt, and turned into "" or -1 instead of being
' rethrown.
Imports System.Diagnostics
Imports System.Diagnostics.Eventing.Reader
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one record's extracted values. In this class only PopolaDati fills them, and it sets a
''' subset: properties such as OrigineDominio, ProcessoId, TargetUtente and Filename stay Nothing
''' unless a caller assigns them.
''' </summary>
Public Class LogEventData

    ''' <summary>
    ''' The source record is kept so that callers can read further values later, for example through
    ''' GetEventProperty.
    ''' </summary>
    Public Property EventRecord As EventRecord
    ''' <summary>
    ''' The event ID as text; the ID checks in PopolaDati compare against string literals such as
    ''' "4624".
    ''' </summary>
    Public Property IdEvento As String
    Public Property DataOra As DateTime
    Public Property PC As String
    Public Property Message As String
    Public Property UserLog As String
    Public Property Tipo As String
    Public Property TaskCategory As String
    Public Property CorrelationId As String
    ''' <summary>
    ''' Keeps its default of 0 for every event other than 4624 and 4625.
    ''' </summary>
    Public Property LogonType As Integer
    ''' <summary>
    ''' PopolaDati only ever sets this to True, for 4688 and 4689, so it never clears a value
    ''' already set on an instance.
    ''' </summary>
    Public Property IsTracking As Boolean
    Public Property Origine As String
    Public Property NomeLog As String
    Public Property OrigineDominio As String
    Public Property OrigineAccount As String
    Public Property IdAccesso As String
    Public Property ProcessoId As String
    Public Property ProcessoNome As String
    Public Property TargetUtente As String
    Public Property TargetDominio As String
    Public Property TargetAccount As String
    Public Property TargetID As String
    Public Property RecordId As String
    Public Property Filename As String

    ''' <summary>
    ''' IdEvento must be assigned before the NomeLog lookup and the logon-type and tracking
    ''' branches, because all three read it. Calling this again on the same instance overwrites the
    ''' fields it sets.
    ''' </summary>
    Public Sub PopolaDati(ByVal eventRecord As EventRecord)
        Me.EventRecord = eventRecord
        Me.IdEvento = eventRecord.Id.ToString()
        Me.DataOra = eventRecord.TimeCreated
        Me.PC = eventRecord.MachineName
        Me.Message = eventRecord.FormatDescription()
        Me.Tipo = eventRecord.LevelDisplayName
        ' Passes the record's task number together with the level name just stored in Tipo, so
        ' Tipo must be set first.
        Me.TaskCategory = Globals.OttieniCategoriaAttivita(eventRecord.Task.Value, Me.Tipo)

        ' ActivityId is nullable. When it has no value, the VB comparison yields Nothing, which If
        ' treats as False. A record with no activity ID and one with Guid.Empty both get "N/A".
        Me.CorrelationId = If(eventRecord.ActivityId <> Guid.Empty, eventRecord.ActivityId.ToString(), "N/A")

        Me.Origine = eventRecord.ProviderName
        Me.RecordId = eventRecord.RecordId.ToString()
        ' A lookup result of "" or Nothing falls back to "Security", because in VB Nothing = "" is
        ' True.
        Me.NomeLog = Globals.GetEventDescription(IdEvento)
        If (Me.NomeLog = "") Then
            Me.NomeLog = "Security"
        End If

        Me.UserLog = GetUserLogFromEvent(eventRecord)
        ' Property 8 (4624) or 10 (4625) is read without a count check. A shorter record throws
        ' out of this method. If parsing fails, TryParse sets LogonType to 0.
        If IdEvento = "4624" Or IdEvento = "4625" Then
            Dim propertyValue As String = eventRecord.Properties(If(IdEvento = "4625", 10, 8)).Value.ToString()
            Integer.TryParse(propertyValue, Me.LogonType)
        End If
        If IdEvento = "4688" Or IdEvento = "4689" Then
            Me.IsTracking = True
        End If
    End Sub

    ''' <summary>
    ''' Estrae l'utente reale dal log security (non il processo)
    ''' Per eventi come 4624, 4625, etc. l'utente è nella proprietà "target user name"
    ''' </summary>
    Public Shared Function GetUserLogFromEvent(ByVal eventRecord As EventRecord) As String
        Try
            ' Records with no properties return here, before any indexing and before the message
            ' fallback.
            If eventRecord.Properties.Count = 0 Then
                Return "" ' Non mostrare nessun utente
            End If

            ' Per eventi 4624/4625 (login/logon failure), l'utente è nella proprietà "target user name"
            Select Case eventRecord.Id.ToString()
                Case "4624", "4625"
                    ' Proprietà aggiornate per la versione corrente di Windows
                    Return eventRecord.Properties(5).Value.ToString() ' Target User Name

                Case "4634", "4647" ' Logoff
                    Return eventRecord.Properties(1).Value.ToString() ' Subject User Name

                Case "4648" ' Logon esplicito con credenziali
                    Return eventRecord.Properties(1).Value.ToString() ' Subject User Name

                Case "4688" ' Process creation
                    Return eventRecord.Properties(1).Value.ToString() ' Subject User Name

                Case "4800", "4801"
                    Return eventRecord.Properties(1).Value.ToString()

                Case "4778", "4779"
                    Return eventRecord.Properties(0).Value.ToString()
                Case "4740" ' Account locked out
                    Return eventRecord.Properties(0).Value.ToString()

                Case "4723", "4724", "4738" ' Password change/reset, user account changed
                    Return eventRecord.Properties(If(eventRecord.Id = 4738, 1, 0)).Value.ToString()

                Case "4732" ' Member added to group
                    Return eventRecord.Properties(0).Value.ToString()
                Case Else
                    ' Only IDs not listed above reach this point. If nothing matches, the Select
                    ' exits and the method returns "" below.
                    Dim utente As String = GetUserFromMessage(eventRecord.FormatDescription())
                    If (utente <> "") Then
                        Return utente
                    End If
            End Select

        Catch ex As Exception
            ' Any exception, including an index beyond the property count on a short record, is
            ' logged and becomes "".
            Globals.ScriviTxt("Errore nel recupero dell'utente reale: " & ex.Message, "RegSecurity")
        End Try
        Return "" ' Non mostrare nessun utente
    End Function

    ''' <summary>
    ''' Estrae l'utente dal messaggio in più lingue
    ''' </summary>
    Private Shared Function GetUserFromMessage(message As String) As String
        ' A Nothing message makes Regex.Match throw ArgumentNullException. That is caught here, so
        ' the method returns "".
        Try
            ' Regex con supporto multilingua
            Dim possibleFields As String() = {
                "Nome account:\s*(\S+)",      ' Italiano
                "Account Name:\s*(\S+)",      ' Inglese
                "Nombre de cuenta:\s*(\S+)",  ' Spagnolo
                "Nom du compte:\s*(\S+)",     ' Francese
                "Kontoname:\s*(\S+)"          ' Tedesco
            }

            For Each pattern As String In possibleFields
                Dim match As Match = Regex.Match(message, pattern, RegexOptions.IgnoreCase)
                If match.Success Then
                    ' Regex.Match returns the earliest occurrence, so when a label appears more
                    ' than once in the message, the first block's value is returned.
                    Return match.Groups(1).Value
                End If
            Next
        Catch ex As Exception
            Globals.ScriviTxt("Errore nel parsing del messaggio: " & ex.Message, "RegSecurity")
        End Try
        Return "" ' Non mostrare nessun utente
    End Function

    ''' <summary>
    ''' Ottiene il tipo di logon (LogonType) da un evento
    ''' </summary>
    Public Shared Function GetLogonTypeFromEvent(ByVal eventRecord As EventRecord) As Integer
        Try
            Dim tipoLogon As Integer
            ' The count check applies only to 4624. For 4625, a record with ten or fewer
            ' properties reaches Properties(10) unguarded, lands in the catch and returns -1.
            If ((eventRecord.Properties.Count > 8 AndAlso eventRecord.Id = 4624) Or eventRecord.Id = 4625) AndAlso Integer.TryParse(eventRecord.Properties(If(eventRecord.Id = 4625, 10, 8)).Value.ToString(), tipoLogon) Then
                Return tipoLogon
            End If
        Catch ex As Exception
            Globals.ScriviTxt("Errore nel recupero di LogonType: " & ex.Message, "RegSecurity")
        End Try
        Return -1 ' Valore non valido
    End Function

    ''' <summary>
    ''' Ottiene la proprietà specifica dell'evento tramite il nome
    ''' </summary>
    Public Shared Function GetEventProperty(ByVal eventRecord As EventRecord, ByVal propertyName As String) As String
        Try
            If eventRecord.Properties.Count = 0 Then
                Return ""
            End If

            Select Case eventRecord.Id
                Case 4800
                    ' Accesso via screensaver unlock
                    Select Case propertyName.ToLower()
                        Case "accountname"
                            If eventRecord.Properties.Count > 1 Then Return eventRecord.Properties(1).Value.ToString()
                        Case "accountdomain"
                            If eventRecord.Properties.Count > 2 Then Return eventRecord.Properties(2).Value.ToString()
                        Case "logonid"
                            If eventRecord.Properties.Count > 3 Then Return eventRecord.Properties(3).Value.ToString()
                    End Select

                Case 4624 ' Logon events
                    Select Case propertyName.ToLower()
                        Case "accountname"
                            If eventRecord.Properties.Count > 4 Then Return eventRecord.Properties(5).Value.ToString()
                        Case "accountdomain"
                            If eventRecord.Properties.Count > 5 Then Return eventRecord.Properties(6).Value.ToString()
                        Case "logonid"
                            If eventRecord.Properties.Count > 6 Then Return eventRecord.Properties(7).Value.ToString()
                    End Select

                Case 4688, 4689 ' Process creation/termination
                    Select Case propertyName.ToLower()
                        Case "processid"
                            ' Both IDs share the Count > 6 guard, but 4689 reads index 5 and 4688
                            ' reads index 7.
                            If eventRecord.Properties.Count > 6 Then Return eventRecord.Properties(If(eventRecord.Id = 4689, 5, 7)).Value.ToString()
                        Case "processname"
                            ' The guard uses the same index as the read: 6 for 4689 and 13 for
                            ' 4688. A 4688 record therefore needs at least 14 properties.
                            If eventRecord.Properties.Count > If(eventRecord.Id = 4689, 6, 13) Then Return eventRecord.Properties(If(eventRecord.Id = 4689, 6, 13)).Value.ToString()
                        Case "accountdomain"
                            If eventRecord.Properties.Count > 1 Then Return eventRecord.Properties(2).Value.ToString()
                        Case "accountname"
                            If eventRecord.Properties.Count > 1 Then Return eventRecord.Properties(1).Value.ToString()
                        Case "logonid"
                            If eventRecord.Properties.Count > 2 Then Return eventRecord.Properties(3).Value.ToString()
                        Case "targetusername"
                            If eventRecord.Properties.Count > 9 Then Return eventRecord.Properties(10).Value.ToString()
                        Case "targetdomainname"
                            If eventRecord.Properties.Count > 10 Then Return eventRecord.Properties(11).Value.ToString()
                        Case "targetaccount"
                            If eventRecord.Properties.Count > 8 Then Return eventRecord.Properties(9).Value.ToString()
                        Case "targetlogonid"
                            If eventRecord.Properties.Count > 11 Then Return eventRecord.Properties(12).Value.ToString()
                    End Select

                ' Every name in this group is guarded by the same minimum of 13 properties. 4656
                ' takes the process ID and name from indexes 14 and 15, while 4659, 4663 and 4670
                ' use 10 and 11.
                Case 4656, 4659, 4663, 4670 ' Security log events con account information standard
                    Select Case propertyName.ToLower()
                        Case "accountdomain"
                            If eventRecord.Properties.Count > 12 Then Return eventRecord.Properties(2).Value.ToString()
                        Case "accountname"
                            If eventRecord.Properties.Count > 12 Then Return eventRecord.Properties(1).Value.ToString()
                        Case "logonid"
                            If eventRecord.Properties.Count > 12 Then Return eventRecord.Properties(3).Value.ToString()
                        Case "processid"
                            If eventRecord.Properties.Count > 12 Then Return eventRecord.Properties(If(eventRecord.Id = 4656, 14, 10)).Value.ToString()
                        Case "processname"
                            ' The raw process-name property is passed to Globals.GetStringaLeft
                            ' with a backslash argument, and its result is returned instead of the
                            ' raw value.
                            If eventRecord.Properties.Count > 12 Then Return Globals.GetStringaLeft(eventRecord.Properties(If(eventRecord.Id = 4656, 15, 11)).Value.ToString(), "\")
                        ' This returns "" explicitly, the same result the other groups reach by
                        ' falling through to the end.
                        Case Else
                            Return ""
                    End Select

                Case 4648 ' Logon esplicito
                    Select Case propertyName.ToLower()
                        Case "accountname"
                            If eventRecord.Properties.Count > 1 Then Return eventRecord.Properties(1).Value.ToString()
                        Case "accountdomain"
                            If eventRecord.Properties.Count > 2 Then Return eventRecord.Properties(2).Value.ToString()
                        Case "logonid"
                            If eventRecord.Properties.Count > 3 Then Return eventRecord.Properties(3).Value.ToString()
                        Case "targetusername"
                            If eventRecord.Properties.Count > 5 Then Return eventRecord.Properties(5).Value.ToString()
                        Case "targetdomainname"
                            If eventRecord.Properties.Count > 6 Then Return eventRecord.Properties(6).Value.ToString()
                        Case "processid"
                            If eventRecord.Properties.Count > 10 Then Return eventRecord.Properties(10).Value.ToString()
                        Case "processname"
                            If eventRecord.Properties.Count > 11 Then Return eventRecord.Properties(11).Value.ToString()
                        Case "ipaddress"
                            If eventRecord.Properties.Count > 12 Then Return eventRecord.Properties(12).Value.ToString()
                        Case "ipport"
                            If eventRecord.Properties.Count > 13 Then Return eventRecord.Properties(13).Value.ToString()
                    End Select

            End Select
        Catch ex As Exception
            ' Any exception here is logged and the method returns "", so callers cannot tell a
            ' failure from an absent value.
            Globals.ScriviTxt("Errore nel recupero proprietà evento: " & ex.Message, "RegSecurity")
        End Try
        Return ""
    End Function

End Class
