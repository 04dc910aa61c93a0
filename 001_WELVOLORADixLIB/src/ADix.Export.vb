Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.DirectoryServices
Imports System.IO
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Builds the per-object CSV log and one delimited data row per directory object. Every row must
''' keep the column order written by CreateExportFile: class, path and gUIDPath first when enabled,
''' then the listed attributes in list order, with empty list entries skipped.
''' </summary>
Public Class ADExport
    ''' <summary>
    ''' Shared by every caller and cleared at the start of each GetLastDomainLogon call. ExportData
    ''' reads it right after that call returns. It still names the first domain controller when no
    ''' controller reported a newer logon. Calls running at the same time all write into this one
    ''' buffer.
    ''' </summary>
    Public Shared _LastDomainLogonDC As New StringBuilder
    ''' <summary>
    ''' Shared buffer that GetGroupMember and GetMemberOf clear on entry. They fill it with the cn
    ''' of each result that had no sAMAccountName, separated by ";". ExportData reads it directly
    ''' after the call that filled it, before the next such call clears it. Only the sAMAccountName
    ''' mode ever writes to it.
    ''' </summary>
    Public Shared _errGetsAMAccountName As New StringBuilder

    '
    '
    ' This routine creates an export file header.
    '
    '
    Public Shared Sub CreateExportLog(curADixExportJobDef As ADixExportJobDef)
        ' Writes the log header, the job settings and the CSV column line. It must run before any
        ' object log lines are added to the same file.
        Dim sbExpLog As New StringBuilder

        Try
            ' Add visiual header and statistics to ADix log file...
            sbExpLog.Append("######################################### TOP OF LOG HEADER #########################################" + vbCrLf)
            sbExpLog.Append("Software:       " + objADixPublic.ProductShortName + objADixPublic.ProductMajorVersion + " (" + My.Application.Info.AssemblyName + ")" + vbCrLf)
            sbExpLog.Append("Version:        " + objADixPublic.ProductShortVersion + vbCrLf)
            sbExpLog.Append("Operation type: " + "ADExport" + vbCrLf)
            ' Records the account under which all directory queries of the job run, since no
            ' credentials are set on any directory entry.
            sbExpLog.Append("User context:   " + WindowsIdentity.GetCurrent.Name + vbCrLf)
            sbExpLog.Append("######################################### END OF LOG HEADER #########################################" + vbCrLf + vbCrLf)
            sbExpLog.Append("######################################## TOP OF JOB SETTINGS ########################################" + vbCrLf)
            sbExpLog.Append("Export job definition name:                " + curADixExportJobDef.Name + vbCrLf)
            sbExpLog.Append("Export file name:                          " + curADixExportJobDef.ExpFile + vbCrLf)
            sbExpLog.Append("Field delimiter:                           " + curADixExportJobDef.ExpDel + vbCrLf)
            sbExpLog.Append("Multi-valued field delimiter:              " + curADixExportJobDef.ExpMValDel + vbCrLf)
            sbExpLog.Append("Text qualifier:                            " + curADixExportJobDef.ExpTextQual + vbCrLf)
            sbExpLog.Append("Export group membership as sAMAccountName: " + CStr(curADixExportJobDef.ExpSam) + vbCrLf)
            sbExpLog.Append("Export attribute 'class':                  " + CStr(curADixExportJobDef.ExpClass) + vbCrLf)
            sbExpLog.Append("Export attribute 'path':                   " + CStr(curADixExportJobDef.ExpPath) + vbCrLf)
            sbExpLog.Append("Export attribute 'GUIDpath':               " + CStr(curADixExportJobDef.ExpGUIDPath) + vbCrLf)
            sbExpLog.Append("Enable multi-threading:                    " + CStr(curADixExportJobDef.EnabExpMT) + vbCrLf)
            sbExpLog.Append("Query root:                                " + curADixExportJobDef.BaseDN + vbCrLf)
            sbExpLog.Append("Query scope:                               " + curADixExportJobDef.Scope + vbCrLf)
            sbExpLog.Append("Include deleted objects:                   " + CStr(curADixExportJobDef.IncludeDelObj) + vbCrLf)
            sbExpLog.Append("Referral chasing option:                   " + CStr(curADixExportJobDef.RefChasingOpt) + vbCrLf)
            sbExpLog.Append("Query string:                              " + curADixExportJobDef.QueryString + vbCrLf)
            sbExpLog.Append("Attributes to export:                      " + curADixExportJobDef.Attributes + vbCrLf)
            sbExpLog.Append("######################################## END OF JOB SETTINGS ########################################" + vbCrLf + vbCrLf)
            sbExpLog.Append("########################################## TOP OF LOG DATA ##########################################" + vbCrLf)
            ' Each log line from ExportData and ExportData2 must have these nine comma-separated
            ' fields. Object lines leave the last three empty, and attribute lines leave fields
            ' four to six empty.
            sbExpLog.Append("date-time,transaction-id,sequence-id,object-name,object-state,object-state-text,attribute-name,attribute-state,attribute-state-text" + vbCrLf)
            ' WriteAllText replaces any file already at ExpLog.
            File.WriteAllText(curADixExportJobDef.ExpLog, sbExpLog.ToString, Encoding.Default)
        Catch ex As Exception When Not objADixGeneralSettings.ADixStackTrace
            ' The message is built from the Err object, which the Catch fills from the caught
            ' exception. ADixStackTrace decides whether the stack trace is added to that text.
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Sub

    '
    '
    ' This routine creates an export file header line.
    '
    '
    Public Shared Sub CreateExportFile(ByRef curADixExportJobDef As ADixExportJobDef)
        Dim arrBufParts() As String
        Dim sbExpFile As New StringBuilder
        Dim strBufAttrib As String
        Dim ADAttribute As ActiveDirectory.ActiveDirectorySchemaProperty
        Dim BufError As Exception

        Try
            ' Add special attributes "class", "path" and "guidpath" only once
            If curADixExportJobDef.ExpClass Then sbExpFile.Append("class" + curADixExportJobDef.ExpDel)
            If curADixExportJobDef.ExpPath Then sbExpFile.Append("path" + curADixExportJobDef.ExpDel)
            If curADixExportJobDef.ExpGUIDPath Then sbExpFile.Append("gUIDPath" + curADixExportJobDef.ExpDel)

            ' Add all attributes from the attributes-to-include list and store the attribute syntax per attribute
            If curADixExportJobDef.Attributes <> "" Then
                arrBufParts = Split(curADixExportJobDef.Attributes, ";")
                For Each strBufAttrib In arrBufParts
                    If strBufAttrib <> "" Then
                        ' The column name is written even when the schema lookup below fails, so
                        ' the header keeps one column for every non-empty list entry, as the data
                        ' rows do.
                        sbExpFile.Append(strBufAttrib + curADixExportJobDef.ExpDel)
                        Try
                            ' The lookup runs against the current forest's schema. A name that is
                            ' not a schema attribute, such as the computed names lastDomainLogon
                            ' or parentPath, makes FindByName throw and takes the fallback below.
                            ADAttribute = ActiveDirectory.ActiveDirectorySchemaProperty.FindByName(New ActiveDirectory.DirectoryContext(ActiveDirectory.DirectoryContextType.Forest), strBufAttrib)
                            ' Stored as "name;syntax" text. GetAttributeValue and
                            ' GetAttributeValue2 split each entry on ";" and use the first entry
                            ' whose name matches, so calling this again with the same job adds
                            ' entries that are never read.
                            curADixExportJobDef.AttributeSyntax.Add(strBufAttrib + ";" + CStr(ADAttribute.Syntax))
                        Catch BufError
                            ' Default to syntax DirectoryString (3), read as plain text, as fallback
                            curADixExportJobDef.AttributeSyntax.Add(strBufAttrib + ";" + "3")
                        End Try
                    End If
                Next
            End If

            ' Removing one character assumes ExpDel is exactly one character long. A longer
            ' delimiter would leave part of it at the end of the header.
            If sbExpFile.Length > 0 Then
                ' Edit export file header as needed and write it to the export file
                sbExpFile.Remove(sbExpFile.Length - 1, 1)
                sbExpFile.Append(vbCrLf)
                ' The data file uses the same encoding setting, so the header and the rows must be
                ' written with one encoding.
                If objADixExportSettings.ExpFileUNI Then
                    ' Create file in Unicode encoding
                    File.WriteAllText(curADixExportJobDef.ExpFile, sbExpFile.ToString, Encoding.Unicode)
                Else
                    ' Create file in Default (ANSI) encoding
                    File.WriteAllText(curADixExportJobDef.ExpFile, sbExpFile.ToString, Encoding.Default)
                End If
            Else
                ' Raised inside the Try, so the Catch below rewraps it and the caller sees a
                ' message starting with "Error 1101:". This is reached only when class, path and
                ' gUIDPath are all off and the attribute list has no non-empty entry.
                Err.Raise(1101, ,
                          "No attributes selected for export, operation aborted.")
            End If
        Catch ex As Exception When Not objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Sub

    '
    '
    ' This routine establishes a properly configured AD query, performs it, and returns the search results.
    '
    '
    Public Shared Function GetExportData(curADixExportJobDef As ADixExportJobDef) As DirectoryServices.SearchResultCollection
        Try
            Using ADProvider As New DirectoryServices.DirectoryEntry
                ' Set up a secure authentication type for all AD operations conducted hereafter.
                ADProvider.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure
                ' BaseDN is assigned as the entry's path directly, so it must be a complete
                ' ADsPath.
                ADProvider.Path = curADixExportJobDef.BaseDN

                Using ADProviderSearcher As New DirectoryServices.DirectorySearcher(ADProvider)
                    ' Set no cache option - safe operations even for large result sets of more than 65 MB
                    ADProviderSearcher.CacheResults = False
                    ' Set query string as defined in the job definition
                    ADProviderSearcher.Filter = curADixExportJobDef.QueryString
                    ' Set search scope as defined in the job definition
                    If curADixExportJobDef.Scope.ToUpper = "ONELEVEL" Then
                        ADProviderSearcher.SearchScope = DirectoryServices.SearchScope.OneLevel
                    Else
                        ' Every scope other than ONELEVEL, including BASE or an empty value, gives
                        ' a subtree search.
                        ADProviderSearcher.SearchScope = DirectoryServices.SearchScope.Subtree
                    End If
                    ' Set referral chasing options and page size
                    ADProviderSearcher.ReferralChasing = CType(curADixExportJobDef.RefChasingOpt, DirectoryServices.ReferralChasingOption)
                    ' RefChasingOpt must hold a valid ReferralChasingOption value, since the
                    ' ReferralChasing setter throws for any other number. Paging at 1000 is set
                    ' only when chasing is neither Subordinate nor All. With those two options
                    ' PageSize stays 0, so the search is not paged and the server's size limit
                    ' applies.
                    If (curADixExportJobDef.RefChasingOpt <> DirectoryServices.ReferralChasingOption.Subordinate) And (curADixExportJobDef.RefChasingOpt <> DirectoryServices.ReferralChasingOption.All) Then ADProviderSearcher.PageSize = 1000
                    ' Set deleted objects option
                    If curADixExportJobDef.IncludeDelObj Then
                        ADProviderSearcher.Tombstone = True
                    Else
                        ADProviderSearcher.Tombstone = False
                    End If
                    ' Set some optimization options and perform the search
                    If Not curADixExportJobDef.IncludeDelObj Then ADProviderSearcher.PropertiesToLoad.AddRange({""})
                    ' The returned collection belongs to the caller, which must dispose it.
                    Return ADProviderSearcher.FindAll
                End Using
            End Using
        Catch ex As Exception When Not objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Function

    '
    '
    ' This routine fetches data from an AD object and returns this data to the caller.
    '
    '
    Public Shared Function ExportData(objectPath As String, curADixExportJobDef As ADixExportJobDef) As Array
        ' Returns a three-element string array: the log text for this object, the data row and the
        ' status. The status is "OK", "Warning" when any single column failed, or "Error n: text"
        ' when the object itself could not be read. The array is filled in Finally, so it comes
        ' back in every case.
        Dim sbExpLog As New StringBuilder
        Dim sbExpData As New StringBuilder
        Dim strExpStatus As String = "OK"
        Dim arrOutput() As String
        Dim intSeqNo As Integer
        ' One GUID per object groups its log lines. The sequence number is 0 on the opening line,
        ' grows by one per exported column, and the closing line takes the next number. Example:
        ' path plus two attributes gives 1, 2 and 3 for the columns and 4 for the closing line.
        Dim guidTransaction As Guid = Guid.NewGuid
        intSeqNo = 0
        Dim bufADObjAttVal, bufADObjAttVal2 As String
        Dim strBufEvalAttribute, strBufAttValue As String
        arrOutput = {"", "", ""}

        Try
            ' Add progress information to ADix log file...
            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + objectPath + """,-,""Exporting object...""" + ",,,")
            Using ADObject As New DirectoryServices.DirectoryEntry
                ADObject.AuthenticationType = DirectoryServices.AuthenticationTypes.Secure
                ADObject.Path = objectPath
                ' Loads the object's default attribute set once. A failed bind or a missing object
                ' throws here and ends in the outer Catch, so the whole object is reported as an
                ' error with no row data.
                ADObject.RefreshCache()

                ' Add class attribute to datarow in case it was requested by the user...
                If curADixExportJobDef.ExpClass Then
                    ' objectClass lists classes from the most general to the most specific, so the
                    ' last value is taken. For the values top, person, organizationalPerson, user
                    ' the column holds "user". The Finally adds the delimiter even on failure, so
                    ' later columns stay under their headers.
                    Try
                        ' Increment sequence counter
                        intSeqNo += 1
                        ' Fetch object data
                        sbExpData.Append(curADixExportJobDef.ExpTextQual & ADObject.Properties("objectClass").Item(ADObject.Properties("objectClass").Count - 1) & curADixExportJobDef.ExpTextQual)
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,OK,""Attribute successfully exported.""")
                    Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                        ' Signal status as such
                        strExpStatus = "Warning"
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                    Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                        ' Signal status as such
                        strExpStatus = "Warning"
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                    Finally
                        ' Finish attribute value, regardless of the export status
                        sbExpData.Append(curADixExportJobDef.ExpDel)
                    End Try
                End If
                ' The path column is the objectPath argument as passed, so it needs no directory
                ' read and cannot fail.
                If curADixExportJobDef.ExpPath Then
                    ' Increment sequence counter
                    intSeqNo += 1
                    ' Fetch object data
                    sbExpData.Append(curADixExportJobDef.ExpTextQual + objectPath + curADixExportJobDef.ExpTextQual + curADixExportJobDef.ExpDel)
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,path,OK,""Attribute successfully exported.""")
                End If
                If curADixExportJobDef.ExpGUIDPath Then
                    Try
                        ' Increment sequence counter
                        intSeqNo += 1
                        ' Fetch object data
                        bufADObjAttVal = CTypeObjectGUID2String(ADObject.Properties("objectGUID").Value)
                        bufADObjAttVal2 = GetBindingStringFromADsPath(objectPath)
                        If bufADObjAttVal2 <> "" Then
                            bufADObjAttVal = bufADObjAttVal2 + "<GUID=" + bufADObjAttVal + ">"
                        Else
                            bufADObjAttVal = "LDAP://<GUID=" + bufADObjAttVal + ">"
                        End If
                        sbExpData.Append(curADixExportJobDef.ExpTextQual + bufADObjAttVal + curADixExportJobDef.ExpTextQual)
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,OK,""Attribute successfully exported.""")
                    Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                        ' Signal status as such
                        strExpStatus = "Warning"
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                    Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                        ' Signal status as such
                        strExpStatus = "Warning"
                        ' Add progress information to ADix log file...
                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                    Finally
                        ' Finish attribute value, regardless of the export status
                        sbExpData.Append(curADixExportJobDef.ExpDel)
                    End Try
                End If
                If curADixExportJobDef.Attributes <> "" Then
                    ' Gather native user attribute "allowLogon", "brokenConnectionAction", "connectClientDrivesAtLogon", "connectClientPrintersAtLogon", "defaultToMainPrinter", "enableRemoteControl", "maxConnectionTime", "maxDisconnectionTime", "maxIdleTime", "reconnectionAction", "terminalServicesHomeDirectory", "terminalServicesHomeDrive", "terminalServicesInitialProgram", "terminalServicesProfilePath", "terminalServicesWorkDirectory" if requested by user...
                    ' Loop through all attributes in the list to be exported and fetch their values
                    For Each strBufEvalAttribute In Split(curADixExportJobDef.Attributes, ";")
                        ' Only CR LF pairs are removed, so attribute lists written over several
                        ' lines still match. A lone CR or LF stays part of the name.
                        strBufEvalAttribute = Replace(strBufEvalAttribute, ControlChars.CrLf, "")
                        ' Empty entries, such as the one after a trailing ";", are skipped here
                        ' just as CreateExportFile skips them, so no extra column appears.
                        If strBufEvalAttribute <> "" Then
                            strBufAttValue = ""
                            Try
                                ' Increment sequence counter
                                intSeqNo += 1
                                ' Fetch object data
                                Select Case strBufEvalAttribute.ToUpper
                                    ' Names are matched in upper case, so any spelling of these
                                    ' computed names works. The spelling from the list is still
                                    ' used for the log and for RefreshCache.
                                    Case "LASTDOMAINLOGON"
                                        ' Only the last objectClass value counts, so only user,
                                        ' computer and inetOrgPerson objects are queried. Any
                                        ' other class gets an empty value and a Warning without
                                        ' contacting any domain controller.
                                        If ADObject.Properties("objectclass").Item(ADObject.Properties("objectclass").Count - 1).ToString.ToUpper = "USER" Or ADObject.Properties("objectclass").Item(ADObject.Properties("objectclass").Count - 1).ToString.ToUpper = "COMPUTER" Or ADObject.Properties("objectclass").Item(ADObject.Properties("objectclass").Count - 1).ToString.ToUpper = "INETORGPERSON" Then
                                            strBufAttValue = GetLastDomainLogon(ADObject)
                                            ' _LastDomainLogonDC must be read before any other
                                            ' GetLastDomainLogon call clears it. When no
                                            ' controller answered, GetLastDomainLogon still
                                            ' returns a non-empty start value, so this branch logs
                                            ' OK in that case too.
                                            If strBufAttValue <> "" Then
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported. Most recent domain logon detected on DC '" & _LastDomainLogonDC.ToString & "'.""")
                                            Else
                                                ' Signal status as such
                                                strExpStatus = "Warning"
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""An unspecified Error occurred during the GetLastDomainLogon process.""")
                                            End If
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""Cannot determine 'lastDomainLogon' for objects of type '" & ADObject.Properties("objectclass").Item(ADObject.Properties("objectclass").Count - 1) & "'.""")
                                        End If
                                    Case "MEMBER"
                                        strBufAttValue = GetGroupMember(ADObject, curADixExportJobDef)
                                        ' OK needs both a non-empty list and no unresolved names.
                                        ' An empty group is logged the same way as a read failure,
                                        ' because both return an empty string.
                                        If strBufAttValue <> "" And _errGetsAMAccountName.ToString = "" Then
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            ' Unresolved names can only exist in sAMAccountName
                                            ' mode. The resolved members are still written to the
                                            ' row; only the log entry changes to Warning.
                                            If curADixExportJobDef.ExpSam And _errGetsAMAccountName.ToString <> "" Then
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Warning,""The sAMAccountNames for the following object(s) could not be resolved: " & _errGetsAMAccountName.ToString & """")
                                            Else
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""Attribute is either empty, does not exist or you do not have sufficient permissions to access the attribute's value(s).""")
                                            End If
                                        End If
                                    Case "MEMBEROF"
                                        strBufAttValue = GetMemberOf(ADObject, curADixExportJobDef)
                                        ' Same rules as for member: an empty list or any
                                        ' unresolved group name turns the entry into a Warning.
                                        If strBufAttValue <> "" And _errGetsAMAccountName.ToString = "" Then
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            If curADixExportJobDef.ExpSam And _errGetsAMAccountName.ToString <> "" Then
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Warning,""The sAMAccountNames for the following object(s) could not be resolved: " & _errGetsAMAccountName.ToString & """")
                                            Else
                                                ' Add progress information to ADix log file...
                                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""Attribute is either empty, does not exist or you do not have sufficient permissions to access the attribute's value(s).""")
                                            End If
                                        End If
                                    Case "PARENTPATH"
                                        ' Resolves the parent through the bound entry, so the
                                        ' result is the parent's full ADsPath. ExportData2 derives
                                        ' it from the path text instead.
                                        strBufAttValue = GetParentPath(ADObject)
                                        If strBufAttValue <> "" Then
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""An unspecified Error occurred during the GetParentPath process.""")
                                        End If
                                    Case "PWDCANTCHANGE"
                                        ' GetPwdCantChange returns "$True" or "$False" on success
                                        ' and an empty string only when reading the security
                                        ' descriptor failed. The empty check here therefore means
                                        ' failure, not a false flag.
                                        strBufAttValue = GetPwdCantChange(ADObject)
                                        If strBufAttValue <> "" Then
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""An unspecified Error occurred during the GetPwdCantChange process.""")
                                        End If
                                    Case Else

                                        ' The remote desktop settings need the object's native
                                        ' ADSI object to expose the TSUSEREXLib interface. If it
                                        ' does not, the cast throws, and the attribute is logged
                                        ' as Error with an empty column.
                                        Select Case strBufEvalAttribute.ToUpper
                                            Case "ALLOWLOGON"
                                                ' Numeric settings are turned into text by
                                                ' assignment, so a value of 0 becomes "0". That is
                                                ' not empty and is logged as OK.
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).AllowLogon
                                            Case "BROKENCONNECTIONACTION"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).BrokenConnectionAction
                                            Case "CONNECTCLIENTDRIVESATLOGON"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).ConnectClientDrivesAtLogon
                                            Case "CONNECTCLIENTPRINTERSATLOGON"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).ConnectClientPrintersAtLogon
                                            Case "DEFAULTTOMAINPRINTER"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).DefaultToMainPrinter
                                            Case "ENABLEREMOTECONTROL"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).EnableRemoteControl
                                            Case "MAXCONNECTIONTIME"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).MaxConnectionTime
                                            Case "MAXDISCONNECTIONTIME"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).MaxDisconnectionTime
                                            Case "MAXIDLETIME"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).MaxIdleTime
                                            Case "RECONNECTIONACTION"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).ReconnectionAction
                                            Case "TERMINALSERVICESHOMEDIRECTORY"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).TerminalServicesHomeDirectory
                                            Case "TERMINALSERVICESHOMEDRIVE"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).TerminalServicesHomeDrive
                                            Case "TERMINALSERVICESINITIALPROGRAM"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).TerminalServicesInitialProgram
                                            Case "TERMINALSERVICESPROFILEPATH"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).TerminalServicesProfilePath
                                            Case "TERMINALSERVICESWORKDIRECTORY"
                                                strBufAttValue = CType(ADObject.NativeObject, TSUSEREXLib.ADsTSUserEx).TerminalServicesWorkDirectory
                                            ' The ADix-prefixed names load the real photo
                                            ' attribute by name and save its bytes as JPEG files.
                                            ' The column holds the file path or paths, not the
                                            ' image data.
                                            Case "ADIXTHUMBNAILPHOTO"
                                                ADObject.RefreshCache({"thumbnailPhoto"})
                                                strBufAttValue = ExportImage("thumbnailPhoto", ADObject, curADixExportJobDef)
                                            Case "ADIXTHUMBNAILLOGO"
                                                ADObject.RefreshCache({"thumbnailLogo"})
                                                strBufAttValue = ExportImage("thumbnailLogo", ADObject, curADixExportJobDef)
                                            Case "ADIXJPEGPHOTO"
                                                ADObject.RefreshCache({"jpegPhoto"})
                                                strBufAttValue = ExportImage("jpegPhoto", ADObject, curADixExportJobDef)
                                            Case "ADIXPHOTO"
                                                ADObject.RefreshCache({"Photo"})
                                                strBufAttValue = ExportImage("Photo", ADObject, curADixExportJobDef)
                                            Case Else
                                                ' Load only the requested attribute into the cache
                                                ADObject.RefreshCache({strBufEvalAttribute})
                                                ' GetAttributeValue returns an empty string for an
                                                ' attribute without a value, which the check below
                                                ' logs as an Error entry.
                                                strBufAttValue = GetAttributeValue(strBufEvalAttribute, ADObject, curADixExportJobDef)
                                        End Select

                                        ' Add progress information to ADix log file...
                                        If strBufAttValue <> "" Then
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                        Else
                                            ' Signal status as such
                                            strExpStatus = "Warning"
                                            ' Add progress information to ADix log file...
                                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""Attribute is either empty, does not exist or you do not have sufficient permissions to access the attribute's value(s).""")
                                        End If
                                End Select
                                ' Fetch object data
                                sbExpData.Append(curADixExportJobDef.ExpTextQual + strBufAttValue + curADixExportJobDef.ExpTextQual)
                            Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                                ' Signal status as such
                                strExpStatus = "Warning"
                                ' Add progress information to ADix log file...
                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                            Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                                ' Signal status as such
                                strExpStatus = "Warning"
                                ' Add progress information to ADix log file...
                                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                            Finally
                                ' Finish attribute value, regardless of the export status
                                sbExpData.Append(curADixExportJobDef.ExpDel)
                            End Try
                        End If
                    Next
                    ' Mask line breaks (CRLF, CR or LF) within the exported data
                    sbExpData.Replace(vbCrLf, "\CRLF\").Replace(vbCr, "\CRLF\").Replace(vbLf, "\CRLF\")
                End If
            End Using

            ' Remove trailing delimiter...
            intSeqNo += 1
            ' Every column adds exactly one ExpDel, so removing one character needs a
            ' single-character delimiter. A row with no columns throws here and reaches the outer
            ' Catch; CreateExportFile refuses to write a header for such a job.
            sbExpData.Remove(sbExpData.Length - 1, 1)
            ' The status stays OK only if no column set it to Warning; the row is returned either
            ' way. The closing log line is added without a line break, so the returned log text
            ' never ends with one.
            If strExpStatus = "OK" Then
                ' Add progress information to ADix log file...
                sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + objectPath + """,OK,""Object successfully exported.""" + ",,,")
            Else
                ' Add progress information to ADix log file...
                sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + objectPath + """,Warning,""Some attributes/attribute values were not exported.""" + ",,,")
            End If
            ' Return data to the caller
        Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
            ' Increment sequence counter and signal status as such
            intSeqNo += 1
            ' CR, LF and double quotes are stripped so the status is a single line that can be
            ' quoted in a CSV field.
            strExpStatus = "Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, vbCr + "|" + vbLf + "|""", "")
            ' Add progress information to ADix log file...
            sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + objectPath + """,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, "") + ",,,")
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            ' Increment sequence counter and signal status as such
            intSeqNo += 1
            strExpStatus = "Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, vbCr + "|" + vbLf + "|""", "")
            ' Add progress information to ADix log file...
            sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + objectPath + """,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, "") + ",,,")
        Finally
            ' Compose function's return array...
            arrOutput(0) = sbExpLog.ToString
            ' After an object error this holds whatever columns were added before the failure,
            ' possibly ending in a delimiter. Callers must check the status element before using
            ' the row.
            arrOutput(1) = sbExpData.ToString
            arrOutput(2) = strExpStatus

            ' Return status and data to the calling routine
            ExportData = arrOutput
        End Try
    End Function

    '
    '
    ' This routine extracts and returns data of an object that a DirectorySearcher variable returns.
    '
    '
    Public Shared Function ExportData2(SR As DirectoryServices.SearchResult, curADixExportJobDef As ADixExportJobDef) As Array
        ' Works only on the properties held in the SearchResult, without binding to the object.
        ' Only PARENTPATH is computed. Every other name, including lastDomainLogon, member, the
        ' remote desktop settings and the photo names, is read as a plain property of the result.
        ' The return array and status values are the same as in ExportData.
        Dim sbExpLog As New StringBuilder
        Dim sbExpData As New StringBuilder
        Dim strExpStatus As String = "OK"
        Dim arrOutput() As String
        Dim intSeqNo As Integer
        Dim guidTransaction As Guid = Guid.NewGuid
        intSeqNo = 0
        Dim bufADObjAttVal As String
        Dim strBufEvalAttribute, strBufAttValue As String
        arrOutput = {"", "", ""}

        Try
            ' Add progress information to ADix log file...
            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + SR.Path + """,-,""Exporting object...""" + ",,,")

            ' Add class attribute to datarow in case it was requested by the user...
            If curADixExportJobDef.ExpClass Then
                ' Same last-value rule for objectClass as in ExportData. A result that lacks
                ' objectClass throws here, and the column stays empty.
                Try
                    ' Increment sequence counter
                    intSeqNo += 1
                    ' Fetch object data
                    sbExpData.Append(curADixExportJobDef.ExpTextQual & SR.Properties("objectClass").Item(SR.Properties("objectClass").Count - 1) & curADixExportJobDef.ExpTextQual)
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,OK,""Attribute successfully exported.""")
                Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                    ' Signal status as such
                    strExpStatus = "Warning"
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                    ' Signal status as such
                    strExpStatus = "Warning"
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,class,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                Finally
                    ' Finish attribute value, regardless of the export status
                    sbExpData.Append(curADixExportJobDef.ExpDel)
                End Try
            End If
            If curADixExportJobDef.ExpPath Then
                ' Increment sequence counter
                intSeqNo += 1
                ' Fetch object data
                sbExpData.Append(curADixExportJobDef.ExpTextQual + SR.Path + curADixExportJobDef.ExpTextQual + curADixExportJobDef.ExpDel)
                ' Add progress information to ADix log file...
                sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,path,OK,""Attribute successfully exported.""")
            End If
            If curADixExportJobDef.ExpGUIDPath Then
                Try
                    ' Increment sequence counter
                    intSeqNo += 1
                    ' Fetch object data
                    bufADObjAttVal = CTypeObjectGUID2String(SR.Properties("objectGUID").Item(0))
                    ' Always the serverless form, because no binding string is derived from
                    ' SR.Path here.
                    bufADObjAttVal = "LDAP://<GUID=" + bufADObjAttVal + ">"
                    sbExpData.Append(curADixExportJobDef.ExpTextQual + bufADObjAttVal + curADixExportJobDef.ExpTextQual)
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,OK,""Attribute successfully exported.""")
                Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                    ' Signal status as such
                    strExpStatus = "Warning"
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                    ' Signal status as such
                    strExpStatus = "Warning"
                    ' Add progress information to ADix log file...
                    sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,,gUIDPath,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                Finally
                    ' Finish attribute value, regardless of the export status
                    sbExpData.Append(curADixExportJobDef.ExpDel)
                End Try
            End If

            If curADixExportJobDef.Attributes <> "" Then
                ' Loop through all attributes in the list to be exported and fetch their values
                For Each strBufEvalAttribute In Split(curADixExportJobDef.Attributes, ";")
                    strBufEvalAttribute = Replace(strBufEvalAttribute, ControlChars.CrLf, "")
                    If strBufEvalAttribute <> "" Then
                        strBufAttValue = ""
                        Try
                            ' Increment sequence counter
                            intSeqNo += 1
                            ' Fetch object data
                            Select Case strBufEvalAttribute.ToUpper
                                Case "PARENTPATH"
                                    strBufAttValue = GetParentPath2(SR.Path)
                                    If strBufAttValue <> "" Then
                                        ' Add progress information to ADix log file...
                                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                    Else
                                        ' Signal status as such
                                        strExpStatus = "Warning"
                                        ' Add progress information to ADix log file...
                                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""An unspecified Error occurred during the GetParentPath process.""")
                                    End If
                                Case Else
                                    ' Everything other than PARENTPATH is looked up in the
                                    ' result's own properties. A name the search did not return
                                    ' gives an empty column and an Error entry.
                                    strBufAttValue = GetAttributeValue2(strBufEvalAttribute, SR, curADixExportJobDef)
                                    ' Add progress information to ADix log file...
                                    If strBufAttValue <> "" Then
                                        ' Add progress information to ADix log file...
                                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",OK,""Attribute successfully exported.""")
                                    Else
                                        ' Signal status as such
                                        strExpStatus = "Warning"
                                        ' Add progress information to ADix log file...
                                        sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error,""Attribute is either empty, does not exist or you do not have sufficient permissions to access the attribute's value(s).""")
                                    End If
                            End Select
                            ' Fetch object data
                            sbExpData.Append(curADixExportJobDef.ExpTextQual + strBufAttValue + curADixExportJobDef.ExpTextQual)
                        Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
                            ' Signal status as such
                            strExpStatus = "Warning"
                            ' Add progress information to ADix log file...
                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, ""))
                        Catch ex As Exception When (objADixGeneralSettings.ADixStackTrace)
                            ' Signal status as such
                            strExpStatus = "Warning"
                            ' Add progress information to ADix log file...
                            sbExpLog.AppendLine(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",,,," + strBufEvalAttribute + ",Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, ""))
                        Finally
                            ' Finish attribute value, regardless of the export status
                            sbExpData.Append(curADixExportJobDef.ExpDel)
                        End Try
                    End If
                Next
                ' Mask line breaks (CRLF, CR or LF) within the exported data
                sbExpData.Replace(vbCrLf, "\CRLF\").Replace(vbCr, "\CRLF\").Replace(vbLf, "\CRLF\")
            End If

            ' Remove trailing delimiter...
            intSeqNo += 1
            ' Same one-character delimiter rule as in ExportData. An empty row throws here and is
            ' reported as an object error.
            sbExpData.Remove(sbExpData.Length - 1, 1)
            If strExpStatus = "OK" Then
                ' Add progress information to ADix log file...
                sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + SR.Path + """,OK,""Object successfully exported.""" + ",,,")
            Else
                ' Add progress information to ADix log file...
                sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + SR.Path + """,Warning,""Some attributes/attribute values were not exported.""" + ",,,")
            End If

            ' Return data to the caller
        Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
            ' Increment sequence counter and signal status as such
            intSeqNo += 1
            strExpStatus = "Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, vbCr + "|" + vbLf + "|""", "")
            ' Add progress information to ADix log file...
            sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + SR.Path + """,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description, """", "") & """", vbCr + "|" + vbLf, "") + ",,,")
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            ' Increment sequence counter and signal status as such
            intSeqNo += 1
            strExpStatus = "Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, vbCr + "|" + vbLf + "|""", "")
            ' Add progress information to ADix log file...
            sbExpLog.Append(DateTime.Now.ToShortDateString + " " + DateTime.Now.ToLongTimeString + "," + guidTransaction.ToString + "," + intSeqNo.ToString + ",""" + SR.Path + """,Error," + Regex.Replace("""Error " & CStr(Err.Number) & ": " & Regex.Replace(Err.Description + ex.StackTrace, """", "") & """", vbCr + "|" + vbLf, "") + ",,,")
        Finally
            ' Compose function's return array...
            arrOutput(0) = sbExpLog.ToString
            arrOutput(1) = sbExpData.ToString
            arrOutput(2) = strExpStatus

            ' Return status and data to the calling routine
            ExportData2 = arrOutput
        End Try
    End Function

    '
    '
    ' This routine returns an ADSI attribute's value.
    '
    '
    Public Shared Function GetAttributeValue(Attribute As String, DE As DirectoryServices.DirectoryEntry, curADixExportJobDef As ADixExportJobDef) As String
        Dim strAttributeValues As New StringBuilder
        ' DirectoryString is the same fallback syntax (3) CreateExportFile stores for unknown names.
        ' It is used here when the attribute has no entry in AttributeSyntax at all.
        Dim LDAPSyntax As Byte = ActiveDirectory.ActiveDirectorySyntax.DirectoryString
        Try
            ' Fetch requested attribute value, if it exists
            If DE.Properties(Attribute).Value IsNot Nothing Then
                For Each strBufAttribSyntax As String In curADixExportJobDef.AttributeSyntax
                    ' Linear search through the stored "name;syntax" pairs; the first pair whose
                    ' name equals Attribute wins.
                    If Attribute = Split(strBufAttribSyntax, ";").GetValue(0) Then
                        LDAPSyntax = Split(strBufAttribSyntax, ";").GetValue(1)
                        Exit For
                    End If
                Next
                ' Multiple values are joined with the job's ExpMValDel, as in the group and
                ' photo functions. Removing the trailing delimiter
                ' assumes it is one character. Example with ";": values a, b and c give "a;b;c".
                If DE.Properties(Attribute).Count > 1 Then
                    ' Add seperator to attribute values
                    For intAttValNo As Integer = 0 To DE.Properties(Attribute).Count - 1
                        strAttributeValues.Append(CTypeADSType2String(DE.Properties(Attribute).Item(intAttValNo), LDAPSyntax, Attribute, DE) + curADixExportJobDef.ExpMValDel)
                    Next
                    ' Remove last multivalue delimiter from attribute values
                    strAttributeValues.Remove(strAttributeValues.Length - 1, 1)
                Else
                    ' Don't add seperator to attribute values
                    strAttributeValues.Append(CTypeADSType2String(DE.Properties(Attribute).Item(0), LDAPSyntax, Attribute, DE))
                End If
            Else
                ' Absent or unloaded attributes read as Nothing. ExportData calls RefreshCache for
                ' the name first so that the value can be loaded.
                Return ""
            End If
            Return strAttributeValues.ToString
        Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Function

    '
    '
    ' This routine returns an ADSI attribute's value.
    '
    '
    Public Shared Function GetAttributeValue2(Attribute As String, SR As DirectoryServices.SearchResult, curADixExportJobDef As ADixExportJobDef) As String
        Dim strAttributeValues As New StringBuilder
        Dim LDAPSyntax As Byte = ActiveDirectory.ActiveDirectorySyntax.DirectoryString
        Try
            ' Fetch requested attribute value, if it exists
            If SR.Properties.Contains(Attribute) Then
                For Each strBufAttribSyntax As String In curADixExportJobDef.AttributeSyntax
                    If Attribute = Split(strBufAttribSyntax, ";").GetValue(0) Then
                        LDAPSyntax = Split(strBufAttribSyntax, ";").GetValue(1)
                        Exit For
                    End If
                Next
                If SR.Properties(Attribute).Count > 1 Then
                    ' Add seperator to attribute values
                    For intAttValNo As Integer = 0 To SR.Properties(Attribute).Count - 1
                        ' For a multi-valued result, SR.GetDirectoryEntry is called once per
                        ' value and disposed after it. A single value passes Nothing as the entry
                        ' to CTypeADSType2String.
                        Using DE As DirectoryServices.DirectoryEntry = SR.GetDirectoryEntry
                            strAttributeValues.Append(CTypeADSType2String(SR.Properties(Attribute).Item(intAttValNo), LDAPSyntax, Attribute, DE) + curADixExportJobDef.ExpMValDel)
                        End Using
                    Next
                    ' Remove last multivalue delimiter from attribute values
                    strAttributeValues.Remove(strAttributeValues.Length - 1, 1)
                Else
                    ' Don't add seperator to attribute values
                    strAttributeValues.Append(CTypeADSType2String(SR.Properties(Attribute).Item(0), LDAPSyntax, Attribute, Nothing))
                End If
            Else
                Return ""
            End If
            Return strAttributeValues.ToString
        Catch ex As Exception When Not (objADixGeneralSettings.ADixStackTrace)
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Function

    '
    '
    ' This routine retrieves domain controller(s) to find last domain logon time in case user requested it.
    '
    '
    Public Shared Function GetLastDomainLogon(DE As DirectoryServices.DirectoryEntry) As String
        ' Asks every domain controller in objADixPublic.DCdNSHostNames, except those in
        ' ExcludedDCs4GetLastDomainLogon, for the object's lastLogon and returns the newest value.
        ' The value is a date string when lastDomainLogon is listed in ConvLargeInt2DateStrAttrib
        ' and a large-integer string otherwise.
        Dim NewestDomainLogon As DateTime
        Dim NewestDomainLogonLarge, curLargeVal As Long
        Dim curuserObjDN, curLogonTime As String
        Dim dcObjectDisabled As Boolean
        Dim NewestDomainLogonDate As DateTime

        ' Reset default value - do not modify!
        '----------
        NewestDomainLogonLarge = 0
        curLargeVal = 0
        dcObjectDisabled = False
        If _LastDomainLogonDC.Length > 0 Then
            _LastDomainLogonDC.Remove(0, _LastDomainLogonDC.Length)
        End If
        ' The start value is the FILETIME epoch, the earliest date lastLogon can express, so any
        ' real logon replaces it. If no controller answers, this date or "0" is what gets
        ' returned, and ExportData logs that as OK.
        NewestDomainLogonDate = #1/1/1601#
        '----------

        Try
            ' The distinguished name comes from the entry's cache, which ExportData loaded before
            ' this call. An empty controller list throws on DCdNSHostNames(0), and the method then
            ' returns an empty string.
            curuserObjDN = CStr(DE.Properties("distinguishedName").Item(0))
            ' Store first DC in variable
            _LastDomainLogonDC.Append(objADixPublic.DCdNSHostNames(0))
            ' Return the newest 'lastLogon' time from the list of all domain controllers
            For Each dc As String In objADixPublic.DCdNSHostNames
                ' Check if DC is on exclusion list, if so, exclude it from processing...
                For Each DCex As String In Split(objADixExportSettings.ExcludedDCs4GetLastDomainLogon, ";")
                    ' Names are compared without regard to case and must equal the DNS host name.
                    ' Entries in the exclusion list are separated by ";".
                    If DCex.ToUpper = dc.ToUpper Then
                        dcObjectDisabled = True
                        Exit For
                    End If
                Next

                If dcObjectDisabled = False Then
                    ' Check if DC is available, if not skip it by error handling...
                    Try
                        ' Fetch data from domain controller
                        '----------
                        ' Create a directory entry for each item.
                        Using ADObject As New DirectoryServices.DirectoryEntry
                            ' Binds to the same object on one specific controller, because
                            ' lastLogon is kept per controller and is not replicated.
                            ADObject.Path = "LDAP://" & dc & "/" & curuserObjDN
                            ADObject.RefreshCache({"lastLogon"})
                            ' Item(0) throws when the controller holds no lastLogon value for the
                            ' object. The Catch below then skips that controller, the same as an
                            ' unreachable one.
                            curLogonTime = CTypeADSType2String(ADObject.Properties("lastLogon").Item(0), ActiveDirectory.ActiveDirectorySyntax.Int64, "lastDomainLogon", ADObject)
                        End Using

                        ' Find latest logon date
                        '----------
                        If objADixExportSettings.ConvLargeInt2DateStrAttrib.ToUpper.Contains("LASTDOMAINLOGON") = True Then
                            ' The setting check above is a substring test on the upper-cased list.
                            ' If CDate cannot parse the returned string, the exception drops this
                            ' controller in the Catch below, as CLng does in the other branch.
                            NewestDomainLogon = CDate(curLogonTime)

                            ' Strictly greater, so on equal times the controller found first keeps
                            ' the credit.
                            If NewestDomainLogon > NewestDomainLogonDate Then
                                ' Remember newest logon date
                                NewestDomainLogonDate = NewestDomainLogon

                                ' Store the domain controller of the newest logon
                                If _LastDomainLogonDC.Length > 0 Then
                                    _LastDomainLogonDC.Remove(0, _LastDomainLogonDC.Length)
                                End If
                                _LastDomainLogonDC.Append(dc)
                            End If
                        Else
                            curLargeVal = CLng(curLogonTime)
                            If curLargeVal > NewestDomainLogonLarge Then
                                ' Remember newest logon date
                                NewestDomainLogonLarge = curLargeVal

                                ' Store the domain controller of the newest logon
                                If _LastDomainLogonDC.Length > 0 Then
                                    _LastDomainLogonDC.Remove(0, _LastDomainLogonDC.Length)
                                End If
                                _LastDomainLogonDC.Append(dc)
                            End If
                        End If
                        '----------
                    Catch e As Exception
                    End Try
                End If

                ' Reset disabled DC-object check variable
                dcObjectDisabled = False
            Next

            ' Return the newest logon value
            If objADixExportSettings.ConvLargeInt2DateStrAttrib.ToUpper.Contains("LASTDOMAINLOGON") Then
                ' Return LDS attribute as date time string...
                Return NewestDomainLogonDate.ToString
            Else
                ' Return LDS attribute as large integer string...
                Return NewestDomainLogonLarge.ToString
            End If
        Catch ex As Exception
            ' Any failure outside the per-controller loop yields an empty string, which ExportData
            ' logs as an error.
            Return ""
        End Try
    End Function

    '
    '
    ' This routine returns the parent OU's path of the object.
    '
    '
    Public Shared Function GetParentPath(DE As DirectoryServices.DirectoryEntry) As String
        Try
            ' Parent is disposed by Using after its path is read. Any bind failure returns an
            ' empty string.
            Using Parent As DirectoryServices.DirectoryEntry = DE.Parent
                Return Parent.Path
            End Using
        Catch ex As Exception
            ' Write error message to variable for return...
            Return ""
        End Try
    End Function

    '
    '
    ' This routine returns the parent OU's path of the object based only on ADPath of the object.
    '
    '
    Public Shared Function GetParentPath2(path As String) As String
        ' Declare variables
        Dim strBufParentPath As String = ""

        Try
            ' The object's own RDN (CN=, OU= or any other) is cut at its first unescaped comma; a
            ' server named in the path stays in front of the parent.
            strBufParentPath = "LDAP://" & GetRDNFromDN(path)(1)
            Return strBufParentPath
        Catch ex As Exception
            ' Write error message to variable for return...
            Return ""
        End Try
    End Function

    '
    '
    ' This routine checks the user object's ACLs for the PWDCANTCHANGE option.
    '
    '
    Public Shared Function GetPwdCantChange(DE As DirectoryServices.DirectoryEntry) As String
        ' Analyze DACL of object for special ACEs
        Dim ADAttributeACE As ActiveDs.IADsAccessControlEntry
        ' Reports "$True" only when the object's DACL holds an entry for the object type GUID
        ' below with AceType AccessDeniedObject (6) for both the AccEVERYONE and the AccSELF
        ' trustee. Either trustee alone gives "$False".
        Dim ADAttributeACL As ActiveDs.IADsAccessControlList
        Dim Everyone As Boolean = False
        Dim Self As Boolean = False
        Try
            Dim ADObjADs As ActiveDs.IADs = CType(DE.NativeObject, ActiveDs.IADs)
            ' ntSecurityDescriptor is read through the ADSI IADs interface so the DACL can be
            ' walked as IADsAccessControlEntry items. Any failure here returns an empty string.
            Dim ADObjADsSD As ActiveDs.IADsSecurityDescriptor = CType(ADObjADs.Get("ntSecurityDescriptor"), ActiveDs.IADsSecurityDescriptor)
            ADAttributeACL = CType(ADObjADsSD.DiscretionaryAcl, ActiveDs.IADsAccessControlList)

            For Each ADAttributeACE In ADAttributeACL
                ' Both sides are upper-cased, so the GUID matches whatever letter case ADSI
                ' reports, but the braces and hyphens must match exactly.
                If UCase(ADAttributeACE.ObjectType) = UCase("{ab721a53-1e2f-11d0-9819-00aa0040529b}") Then
                    ' Trustee names are compared as exact strings, so AccEVERYONE and AccSELF must
                    ' hold them in the form the DACL reports.
                    If ADAttributeACE.Trustee = objADixPublic.AccEVERYONE And ADAttributeACE.AceType = System.Security.AccessControl.AceType.AccessDeniedObject Then
                        Everyone = True
                    End If
                    If ADAttributeACE.Trustee = objADixPublic.AccSELF And ADAttributeACE.AceType = System.Security.AccessControl.AceType.AccessDeniedObject Then
                        Self = True
                    End If
                End If
            Next

            If Everyone = True And Self = True Then
                GetPwdCantChange = "$True"
            Else
                GetPwdCantChange = "$False"
            End If
        Catch ex As Exception
            ' An empty result marks a failure; the flag itself is always one of the two non-empty
            ' strings above.
            Return ""
        End Try
    End Function

    '
    '
    ' This routine gets the group members of the object.
    '
    '
    Public Shared Function GetGroupMember(DE As DirectoryServices.DirectoryEntry, curADixExportJobDef As ADixExportJobDef) As String
        ' Declare variables
        Dim sbBufGroupMembers As New StringBuilder

        ' Reset default values
        If _errGetsAMAccountName.Length > 0 Then
            ' Cleared on every call, so after return it lists only the members of this group that
            ' had no sAMAccountName.
            _errGetsAMAccountName.Remove(0, _errGetsAMAccountName.Length)
        End If
        Dim strBufGroupMembers As String = ""

        Try
            If curADixExportJobDef.ExpSam Then
                ' An attribute scope query returns the objects named in the group's member
                ' attribute as search results, one per member. It requires the base scope set
                ' next. PageSize lets large member lists come back in pages.
                Using searcher As New DirectoryServices.DirectorySearcher(DE, "(objectClass=*)", {"sAMAccountName", "cn"})
                    searcher.SearchScope = DirectoryServices.SearchScope.Base
                    searcher.AttributeScopeQuery = "member"
                    searcher.PageSize = 1000

                    Using SR As DirectoryServices.SearchResultCollection = searcher.FindAll
                        ' Return group members based on sAMAccountName
                        For Each result As DirectoryServices.SearchResult In SR
                            ' Fetch all group members as sAMAccountName
                            '----------
                            If result.Properties.Contains("sAMAccountName") Then
                                ' Only the first sAMAccountName value is used, and members are
                                ' joined with the job's ExpMValDel.
                                sbBufGroupMembers.Append(result.Properties("sAMAccountName").Item(0) & curADixExportJobDef.ExpMValDel)
                            Else
                                ' A member without sAMAccountName is listed by cn instead of being
                                ' written to the row. If it has no cn either, Item(0) throws and
                                ' the whole method returns an empty string.
                                _errGetsAMAccountName.Append(result.Properties("cn").Item(0) & ";")
                            End If
                        Next
                    End Using
                End Using
            Else
                ' Without ExpSam every member is written as its distinguishedName, and no name can
                ' end up unresolved.
                Using searcher As New DirectoryServices.DirectorySearcher(DE, "(objectClass=*)", {"distinguishedName"})
                    searcher.SearchScope = DirectoryServices.SearchScope.Base
                    searcher.AttributeScopeQuery = "member"
                    searcher.PageSize = 1000

                    Using SR As DirectoryServices.SearchResultCollection = searcher.FindAll
                        ' Return group members based on distinguishedname
                        For Each result As DirectoryServices.SearchResult In SR
                            ' Fetch all group members as distinguishedname
                            '----------
                            sbBufGroupMembers.Append(result.Properties("distinguishedName").Item(0) & curADixExportJobDef.ExpMValDel)
                        Next
                    End Using
                End Using
            End If

            'Return all objects that could NOT be resolved...
            If _errGetsAMAccountName.Length > 0 Then
                ' Drops the trailing ";" so the log shows the list as "cn1;cn2".
                _errGetsAMAccountName.Remove(_errGetsAMAccountName.Length - 1, 1)
            End If
            If sbBufGroupMembers.Length > 0 Then
                ' Strips the trailing ExpMValDel, which assumes a one-character delimiter. Example
                ' with ";": "a;b;" becomes "a;b".
                strBufGroupMembers = sbBufGroupMembers.Remove(sbBufGroupMembers.Length - 1, 1).ToString
            End If

            ' An empty group and a failed search both return an empty string.
            Return strBufGroupMembers
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '
    '
    ' This routine gets the user's memberof list of groups.
    '
    '
    Public Shared Function GetMemberOf(DE As DirectoryServices.DirectoryEntry, curADixExportJobDef As ADixExportJobDef) As String
        ' Declare variables
        Dim sbBufMemberOf As New StringBuilder

        ' Reset default values
        If _errGetsAMAccountName.Length > 0 Then
            ' Same rules as GetGroupMember, but the attribute scope query follows the object's
            ' memberOf attribute. The primary group, which memberOf does not list, is therefore
            ' not included.
            _errGetsAMAccountName.Remove(0, _errGetsAMAccountName.Length)
        End If
        Dim strBufMemberOf As String = ""

        Try
            If curADixExportJobDef.ExpSam Then
                Using searcher As New DirectoryServices.DirectorySearcher(DE, "(objectClass=*)", {"sAMAccountName", "cn"})
                    searcher.SearchScope = DirectoryServices.SearchScope.Base
                    searcher.AttributeScopeQuery = "memberOf"
                    searcher.PageSize = 1000

                    Using SR As DirectoryServices.SearchResultCollection = searcher.FindAll
                        ' Return groups based on sAMAccountName
                        For Each result As DirectoryServices.SearchResult In SR
                            ' Fetch all groups as sAMAccountName
                            '----------
                            If result.Properties.Contains("sAMAccountName") = True Then
                                sbBufMemberOf.Append(result.Properties("sAMAccountName").Item(0) & curADixExportJobDef.ExpMValDel)
                            Else
                                _errGetsAMAccountName.Append(result.Properties("cn").Item(0) & ";")
                            End If
                        Next
                    End Using
                End Using
            Else
                Using searcher As New DirectoryServices.DirectorySearcher(DE, "(objectClass=*)", {"distinguishedName"})
                    searcher.SearchScope = DirectoryServices.SearchScope.Base
                    searcher.AttributeScopeQuery = "memberOf"
                    searcher.PageSize = 1000

                    Using SR As DirectoryServices.SearchResultCollection = searcher.FindAll
                        ' Return groups based on distinguishedname
                        For Each result As DirectoryServices.SearchResult In SR
                            ' Fetch all groups as distinguishedname
                            '----------
                            sbBufMemberOf.Append(result.Properties("distinguishedName").Item(0) & curADixExportJobDef.ExpMValDel)
                        Next
                    End Using
                End Using
            End If

            'Return all objects that could NOT be resolved...
            If _errGetsAMAccountName.Length > 0 Then
                _errGetsAMAccountName.Remove(_errGetsAMAccountName.Length - 1, 1)
            End If
            If sbBufMemberOf.Length > 0 Then
                strBufMemberOf = sbBufMemberOf.Remove(sbBufMemberOf.Length - 1, 1).ToString
            End If

            Return strBufMemberOf
        Catch ex As Exception
            Return ""
        End Try
    End Function

    '
    '
    ' This routine exports all image data of an attribute to files in the folder that the export file specifies.
    '
    '
    Public Shared Function ExportImage(Attribute As String, DE As DirectoryServices.DirectoryEntry, curADixExportJobDef As ADixExportJobDef) As String
        ' Writes every value of Attribute as a JPEG file in the export file's folder and returns
        ' the written paths, joined with the job's ExpMValDel. Returns an empty string when the
        ' attribute has no value. Any decode or write failure is rethrown, and ExportData logs it
        ' for this column.
        Dim sbExpImage As New StringBuilder
        Dim ImagePathFile_cur As String
        Dim photoBytes As Byte()
        Dim photoName As String
        Dim photoNameMod As String
        Dim photoCounter As Integer

        Try
            ' If the attribute is not set for the object leave method, else process the image(s)...
            If DE.Properties(Attribute).Value IsNot Nothing Then
                ' Retrieve required properties
                '----------
                photoName = CStr(DE.Properties("name").Item(0))
                ' File names are built from the object's name attribute after
                ' RemoveInvalidFileNameChars, so two objects with the same name compete for the
                ' same file name.
                photoNameMod = RemoveInvalidFileNameChars(photoName)
                ImagePathFile_cur = ""

                ' Retrieve the images from AD
                '----------
                If DE.Properties(Attribute).Count > 1 Then
                    ' Each value gets its index as a suffix. Example for an object named u1 with
                    ' two thumbnailPhoto values: u1_thumbnailPhoto0.jpg and
                    ' u1_thumbnailPhoto1.jpg.
                    For photoCounter = 0 To (DE.Properties(Attribute).Count - 1)
                        ' Set STATIC part of export file...
                        If File.Exists(Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + Attribute + CStr(photoCounter) + ".jpg") Then
                            ' When that name is already taken, the object's GUID is inserted, as
                            ' in u1_<guid>_thumbnailPhoto0.jpg. This second name is not checked,
                            ' and Save replaces a file already there.
                            ImagePathFile_cur = Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + DE.Guid.ToString + "_" + Attribute + CStr(photoCounter) + ".jpg"
                        Else
                            ImagePathFile_cur = Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + Attribute + CStr(photoCounter) + ".jpg"
                        End If

                        ' Retrieve current image
                        photoBytes = CType(DE.Properties(Attribute).Item(photoCounter), Byte())
                        ' The bytes are decoded by GDI+ and encoded again as JPEG, so the file is
                        ' JPEG whatever format was stored. Bytes that are not an image make
                        ' FromStream throw.
                        Using bmpImage As Image = Image.FromStream(New MemoryStream(photoBytes))
                            bmpImage.Save(ImagePathFile_cur, System.Drawing.Imaging.ImageFormat.Jpeg)
                        End Using
                        sbExpImage.Append(ImagePathFile_cur + curADixExportJobDef.ExpMValDel)
                        ImagePathFile_cur = ""
                        photoBytes = Nothing
                    Next
                    ' Remove last multivalue delimiter from attribute values
                    sbExpImage.Remove(sbExpImage.Length - 1, 1)
                Else
                    ' Set STATIC part of export file...
                    If File.Exists(Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + Attribute + ".jpg") Then
                        ' Single value: same naming rule without the index, such as
                        ' u1_thumbnailPhoto.jpg or u1_<guid>_thumbnailPhoto.jpg.
                        ImagePathFile_cur = Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + DE.Guid.ToString + "_" + Attribute + ".jpg"
                    Else
                        ImagePathFile_cur = Path.GetDirectoryName(curADixExportJobDef.ExpFile) + "\" + photoNameMod + "_" + Attribute + ".jpg"
                    End If

                    ' Retrieve current image
                    photoBytes = CType(DE.Properties(Attribute).Item(0), Byte())
                    Using bmpImage As Image = Image.FromStream(New MemoryStream(photoBytes))
                        bmpImage.Save(ImagePathFile_cur, System.Drawing.Imaging.ImageFormat.Jpeg)
                    End Using
                    sbExpImage.Append(ImagePathFile_cur)
                    ImagePathFile_cur = ""
                    photoBytes = Nothing
                End If
            Else
                ' No value means no file and an empty column, which ExportData logs as an Error
                ' entry.
                Return ""
            End If

            Return sbExpImage.ToString
        Catch ex As Exception When Not objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description, ex)
        Catch ex As Exception When objADixGeneralSettings.ADixStackTrace
            Throw New Exception("Error " & CStr(Err.Number) & ": " & Err.Description & ex.StackTrace, ex)
        End Try
    End Function
End Class
