' Imports rows from a delimited text file into Active Directory, creating, updating or deleting
' one directory object per data row and producing CSV-style log text for each row.
' ValidateImportFile reads the header and records the column positions in an ADixImportOp,
' CreateImportLog writes the log preamble, and GetImportData returns the raw data lines.
' ImportData takes one line at a time together with the job definition and that ADixImportOp,
' chooses create, update or delete through GetImportOperationMode or GetObjectPath2Delete, and
' hands the directory writes to CreateObject, UpdateObject, DeleteObject and
' SetComputerPrimaryGroup. Each helper returns its log lines, a state and the sequence number it
' reached, and ImportData passes that number on to the next call, so all lines of one row share a
' transaction GUID and carry increasing sequence ids. The shared ADixStackTrace setting decides
' throughout whether stack traces are appended to error messages.
Imports System
Imports System.DateTime
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.DirectoryServices
Imports System.Security.Principal
Imports System.Xml


''' <summary>
''' Holds the import steps as shared functions with no instance state; the only state they share is
''' read from the ADix settings objects (general, import, public and RootDSE) and passed along in
''' ADixImportJobDef and ADixImportOp.
''' </summary>
Public Class ADImport


    ''' <summary>
    ''' Reads only the header line of the import file, derives the attribute list that is stored in
    ''' the job definition's Attributes, and writes a preamble of product, user, job settings and
    ''' the CSV column header that the per-row lines follow. File.WriteAllText replaces any existing
    ''' file at ImpLog, so this has to come before any row line is written to that file.
    ''' </summary>
    Public Shared Sub CreateImportLog(ByVal curADixImportJobDef As ADixImportJobDef)

        'CREATES AN IMPORT JOB LOG FILE


        'VARIABLE DECLARATION

        Dim oStrBuildADixImportLog As New System.Text.StringBuilder
        Dim headerLine As String = ""


        'LOADS THE SOURCE CSV INTO A STREAMREADER

        Try
            ' FileShare.Read lets other readers open the file at the same time while writers are
            ' refused during the read; Encoding.Default reads it in the system's default code
            ' page, the same encoding used when the log is written below.
            Using cfs As New FileStream(curADixImportJobDef.ImpFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using sread As New StreamReader(cfs, Encoding.Default)

                    headerLine = sread.ReadLine()
                    Dim headerName As String
                    Dim upperName As String
                    Dim headerNames() As String
                    ' The header is split on the raw delimiter with no handling of the text
                    ' qualifier, so a quoted column name keeps its quote characters in the
                    ' attribute list.
                    headerNames = Split(headerLine, curADixImportJobDef.ImpDel)
                    ' Keeps each column that will be written as an attribute: PATH, CLASS, the key
                    ' attribute and empty names are left out, compared case-insensitively, while
                    ' an ADIXDEL column stays in the list. Starting from an empty Attributes, the
                    ' header 'path;class;sAMAccountName;mail;' with key sAMAccountName yields
                    ' 'mail;' because the trailing empty column is skipped.
                    For Each headerName In headerNames
                        upperName = headerName.ToUpper()
                        If upperName = "PATH" Then Continue For
                        If upperName = "CLASS" Then Continue For
                        If upperName = curADixImportJobDef.UpdKeyAttrib.ToUpper() Then Continue For
                        If upperName = "" Then Continue For

                        ' Add to the list of attributes
                        curADixImportJobDef.Attributes += headerName + ";"
                    Next
                End Using
            End Using

            ' Drops the ';' added after the last name, so 'mail;' becomes 'mail'. The guard
            ' matters because with no attribute column the length would be -1, and Mid throws on a
            ' negative length.
            If curADixImportJobDef.Attributes <> "" Then _
               curADixImportJobDef.Attributes = Mid(curADixImportJobDef.Attributes, 1, Len(curADixImportJobDef.Attributes) - 1)


            'ADD LOG HEADER

            oStrBuildADixImportLog.Append("######################################### TOP OF LOG HEADER #########################################" + vbCrLf)
            ' Product name and version come from the shared ADix.objADixPublic settings, and the
            ' assembly name identifies the running executable.
            oStrBuildADixImportLog.Append("Software:       " & ADix.objADixPublic.ProductShortName & ADix.objADixPublic.ProductMajorVersion & " (" & My.Application.Info.AssemblyName & ")" + vbCrLf)
            oStrBuildADixImportLog.Append("Version:        " & ADix.objADixPublic.ProductShortVersion + vbCrLf)
            oStrBuildADixImportLog.Append("Operation type: ADImport" + vbCrLf)
            ' Records the Windows account the process runs under, which is the identity used for
            ' the directory binds in this class, since none of them supply a user name or
            ' password.
            oStrBuildADixImportLog.Append("User context:   " & WindowsIdentity.GetCurrent().Name & vbCrLf)
            oStrBuildADixImportLog.Append("######################################### END OF LOG HEADER #########################################" + vbCrLf + vbCrLf)


            'ADD IMPORT JOB DEFINITION INFO TO LOG

            oStrBuildADixImportLog.Append("######################################## TOP OF JOB SETTINGS ########################################" + vbCrLf)
            oStrBuildADixImportLog.Append("Import job definition name:                " & curADixImportJobDef.Name + vbCrLf)
            oStrBuildADixImportLog.Append("Import file name:                          " & curADixImportJobDef.ImpFile + vbCrLf)
            oStrBuildADixImportLog.Append("Field delimiter:                           " & curADixImportJobDef.ImpDel + vbCrLf)
            oStrBuildADixImportLog.Append("Multi-valued field delimiter:              " & curADixImportJobDef.ImpMValDel + vbCrLf)
            oStrBuildADixImportLog.Append("Text qualifier:                            " & curADixImportJobDef.ImpTextQual + vbCrLf)
            oStrBuildADixImportLog.Append("Key attribute:                             " & curADixImportJobDef.UpdKeyAttrib + vbCrLf)
            ' Boolean settings are joined with &, so they appear as True or False in the log.
            oStrBuildADixImportLog.Append("Create new objects:                        " & curADixImportJobDef.CreateNewObj & vbCrLf)
            oStrBuildADixImportLog.Append("Enable newly created objects               " & curADixImportJobDef.EnabNewAcc & vbCrLf)
            oStrBuildADixImportLog.Append("Import group membership as sAMAccountName: " & curADixImportJobDef.ImpSam & vbCrLf)
            oStrBuildADixImportLog.Append("Clear group membership before import:      " & curADixImportJobDef.ClrMemberOf & vbCrLf)
            oStrBuildADixImportLog.Append("Clear group members before import:         " & curADixImportJobDef.ClrMember & vbCrLf)
            oStrBuildADixImportLog.Append("Enable multi-threading:                    " & curADixImportJobDef.EnabImpMT & vbCrLf)
            oStrBuildADixImportLog.Append("Attributes to import:                      " & curADixImportJobDef.Attributes + vbCrLf)
            oStrBuildADixImportLog.Append("######################################## END OF JOB SETTINGS ########################################" + vbCrLf + vbCrLf)


            'ADD COLUMN HEADERS TO LOG

            oStrBuildADixImportLog.Append("########################################## TOP OF LOG DATA ##########################################" + vbCrLf)
            ' These nine names define the log layout. Object-level lines fill object-name,
            ' object-state and object-state-text and end with three empty attribute columns, while
            ' attribute-level lines from UpdateObject, DeleteObject, SetComputerPrimaryGroup and
            ' successful CreateObject steps leave the three object columns empty and fill the
            ' attribute columns.
            oStrBuildADixImportLog.Append("date-time,transaction-id,sequence-id,object-name,object-state,object-state-text,attribute-name,attribute-state,attribute-state-text" + vbCrLf)


            'WRITES THE LOG HEADER INFO TO THE LOG FILE

            File.WriteAllText(curADixImportJobDef.ImpLog, oStrBuildADixImportLog.ToString(), Encoding.Default)


        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False

            ' VB fills Err from the caught exception, so Err.Number and Err.Description describe
            ' it, and the original exception is kept as the inner exception. The two Catch filters
            ' differ only in whether the stack trace is appended, as chosen by the global
            ' ADixStackTrace flag.
            Throw New Exception("Error " & Err.Number & ": " & Err.Description, e)

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True

            Throw New Exception("Error " & Err.Number & ": " & Err.Description & e.StackTrace, e)

        End Try

    End Sub


    ''' <summary>
    ''' Reads the header and the first data row and returns a fresh ADixImportOp holding the
    ''' trimmed, upper-cased header names in column order, the positions of the PATH, CLASS, key and
    ''' ADIXDEL columns, and two flags. isImpFileValid is set only when the first data row has as
    ''' many fields as Header has entries; later rows are checked one by one in ImportData against
    ''' the same Header count.
    ''' </summary>
    Public Shared Function ValidateImportFile(ByVal importFile As String, ByVal UpdKeyAttrib As String, ByVal delimiter As Char, ByVal quote As Char) As ADixImportOp

        'VALIDATES THE IMPORT FILE

        'DECLARE VARIABLES
        Dim ADixImportOp As New ADixImportOp
        Dim curHeaderList As New ArrayList
        Dim dataRowList As New ArrayList
        Dim tmpStringReader As StringReader

        Try
            ' Positions that the loop below does not set keep the values ResetToDefault gives
            ' them, and ImportData reads a position of -1 as an absent column.
            ADixImportOp.ResetToDefault()

            'LOADS THE SOURCE CSV INTO A STREAMREADER

            ADixImportOp.ImportStartTime = DateTime.Now

            ' Opened for reading only, with other readers allowed, in the same code page as the
            ' other readers of this file.
            Using cfs As New FileStream(importFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using sread As New StreamReader(cfs, Encoding.Default)

                    'PARSES THE FIRST LINE INTO HEADER ARRAY

                    tmpStringReader = New StringReader(sread.ReadLine())
                    ' The header line is wrapped in a StringReader so the shared ADix CSV parser
                    ' can read it like a stream. If the file is empty, ReadLine returns Nothing
                    ' and the StringReader constructor throws ArgumentNullException, which reaches
                    ' the caller through the Catch below.
                    curHeaderList = ADix.CTypeCSV2ArryList(tmpStringReader, delimiter, quote, "\"c, ChrW(0))

                    'CHECKS IF NECESSARY COLUMNS PATH AND CLASS EXIST AND IF SO ASSIGNS THEIR POSITION e.g. HPOS_UpdKeyAttrib

                    Dim i As Integer
                    ' Select Case tests its cases in order and takes the first match, so a column
                    ' named PATH always lands in the PATH case even when PATH is also the
                    ' configured key; that case therefore sets the key position itself.
                    For i = 0 To curHeaderList.Count - 1

                        ' Names are trimmed and upper-cased before matching, so 'Path ', 'path'
                        ' and 'PATH' are all recognised, and Header keeps this same form, which
                        ' CheckMandatoryAttributes and GetMandatoryAttributes later search with
                        ' upper-cased names.
                        Select Case Trim(curHeaderList.Item(i).ToString.ToUpper())


                            'ACTIONS IF HEADER ATTRIBUTE IS PATH

                            Case "PATH"
                                ' The PATH position is recorded whatever the key is, because
                                ' ImportData uses the path column both to name objects in the log
                                ' and to create new ones.
                                ADixImportOp.HPos_Path = i
                                If UpdKeyAttrib.ToUpper() = "PATH" Then _
                                   ADixImportOp.HPos_UpdKeyAttrib = i
                                ADixImportOp.Header.Add(Trim(curHeaderList.Item(i).ToString.ToUpper()))


                                'ACTIONS IF HEADER ATTRIBUTE IS CLASS

                            Case "CLASS"
                                ADixImportOp.HPos_Class = i
                                ADixImportOp.Header.Add(Trim(curHeaderList.Item(i).ToString.ToUpper()))


                                'ACTIONS IF HEADER ATTRIBUTE IS ALSO THE UPDATE KEY ATTRIBUTE

                            Case UpdKeyAttrib.ToUpper()
                                ADixImportOp.HPos_UpdKeyAttrib = i
                                ADixImportOp.Header.Add(Trim(curHeaderList.Item(i).ToString.ToUpper()))


                                'ACTIONS IF HEADER ATTRIBUTE IS THE DELETE COLUMN

                            Case "ADIXDEL"
                                ' ADIXDEL turns the file into a deletion file: every row that
                                ' passes the parse and field-count checks in ImportData goes to
                                ' the delete branch once this position is set. Its presence also
                                ' counts as an attribute column for isImpAttribPresent.
                                ADixImportOp.HPos_DelAttrib = i
                                ADixImportOp.Header.Add(Trim(curHeaderList.Item(i).ToString.ToUpper()))
                                ADixImportOp.isImpAttribPresent = True


                                'ACTIONS FOR ANY OTHER HEADER ATTRIBUTE

                            Case Else
                                ' Empty header names are not added to Header, so Header.Count
                                ' counts only named columns, and the count check below compares
                                ' against this reduced number.
                                If Trim(curHeaderList.Item(i).ToString.ToUpper()) <> "" Then
                                    ADixImportOp.Header.Add(Trim(curHeaderList.Item(i).ToString.ToUpper()))
                                    ADixImportOp.isImpAttribPresent = True
                                End If

                        End Select
                    Next


                    'PARSES THE FIRST DATAROW INTO AN ARRAY FOR SANITY CHECKING

                    tmpStringReader = New StringReader(sread.ReadLine())
                    ' The first data row is parsed with the same arguments that ParseDatarow uses
                    ' for every row, so the count compared here is the count ImportData will see.
                    ' A file with a header but no data row again passes Nothing to StringReader
                    ' and throws.
                    dataRowList = ADix.CTypeCSV2ArryList(tmpStringReader, delimiter, quote, ChrW(0), ChrW(0))

                    'CHECKS IF THE NUMBER OF ITEMS IN THE HEADER IS THE SAME AS THE NUMBER OF ITEMS IN THE FIRST DATAROW

                    If dataRowList.Count = ADixImportOp.Header.Count Then
                        ADixImportOp.isImpFileValid = True
                    End If

                End Using
            End Using

            Return ADixImportOp


        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False

            ' Unlike the other rethrows in this class, this message carries no 'Error n:' prefix,
            ' only the description and, when enabled, the stack trace.
            Throw New Exception(Err.Description, e)

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True

            Throw New Exception(Err.Description & e.StackTrace, e)

        End Try

    End Function


    ''' <summary>
    ''' Builds a table from the /ADixCfg/ObjectClassDefs section of the configuration file: the key
    ''' is each child's name attribute in upper case, and the value is the text of its
    ''' MandatoryAttributes child, a ';'-separated list used by CheckMandatoryAttributes and
    ''' GetMandatoryAttributes. For example, a child with name 'user' whose MandatoryAttributes text
    ''' is 'cn;sAMAccountName' gives USER mapped to 'cn;sAMAccountName'. Any failure, such as a
    ''' missing file, a missing section or a repeated class name, returns an empty table.
    ''' </summary>
    Public Shared Function GetObjectClassDefs() As Hashtable

        Dim retHashTable As Hashtable
        Dim curHashTable As New Hashtable
        Dim oXmlDataDocument As New XmlDataDocument()
        Dim oXmlNode As XmlNode
        Dim oXmlElement As XmlElement
        Dim curClass As String = ""
        Dim curMandatoryAttributes As String = ""


        Try

            oXmlDataDocument.Load(ADix.objADixGeneralSettings.ADixCfgFile)
            oXmlElement = oXmlDataDocument.DocumentElement
            oXmlNode = oXmlElement.SelectSingleNode("/ADixCfg/ObjectClassDefs")

            ' A missing ObjectClassDefs section makes oXmlNode Nothing, so this test throws and
            ' the Catch empties the table.
            If oXmlNode.HasChildNodes Then
                For Each objClassDef As Xml.XmlNode In oXmlNode
                    ' Each child element has to carry a 'name' attribute, and any exception while
                    ' reading one child ends in the Catch, which empties the table already built.
                    If objClassDef.Attributes.Count > 0 Then
                        curClass = objClassDef.Attributes("name").Value.ToUpper()
                        ' Definitions with no child nodes are not stored, so an object of that
                        ' class is reported as having no class definition when it is created.
                        If objClassDef.HasChildNodes Then
                            ' Reset for each class so that a definition without a
                            ' MandatoryAttributes child stores an empty list rather than the list
                            ' of the class read before it.
                            curMandatoryAttributes = ""
                            For Each singleDef As Xml.XmlNode In objClassDef
                                ' When a class has several MandatoryAttributes children, the last
                                ' one read is kept.
                                If singleDef.Name.ToUpper() = "MANDATORYATTRIBUTES" Then _
                                  curMandatoryAttributes = singleDef.InnerText
                            Next
                            ' Hashtable.Add throws on a key already present, so two definitions
                            ' whose names differ only in case also end in the Catch with an empty
                            ' table.
                            curHashTable.Add(curClass, curMandatoryAttributes)
                        End If
                    End If
                Next
            End If

        Catch ex As Exception

            ' Clearing rather than returning the partial table means a configuration error leaves
            ' no class usable, instead of allowing only the classes that were read before the
            ' failure.
            curHashTable.Clear()

        Finally

            retHashTable = curHashTable

        End Try

        Return retHashTable

    End Function


    ''' <summary>
    ''' Returns each non-empty line after the header as raw text, one list entry per physical line,
    ''' for ImportData to parse one at a time. Lines are kept as read, text qualifiers included, and
    ''' blank lines are dropped here, so they never produce log entries.
    ''' </summary>
    Public Shared Function GetImportData(ByVal curADixImportJobDef As ADixImportJobDef) As ArrayList

        'GETS THE DATAROWS FROM THE CSV FILE WITHOUT THE HEADER

        Dim dataRows As New ArrayList
        Dim dataRow As New StringBuilder

        Try
            Using cfs As New FileStream(curADixImportJobDef.ImpFile, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using sread As New StreamReader(cfs, Encoding.Default)

                    ' bypasses the header row
                    sread.ReadLine()

                    ' reads the whole file until complete into an arraylist
                    Do Until sread.EndOfStream
                        ' The builder is emptied before each line so that one instance serves the
                        ' whole file; an empty line leaves it empty and is then skipped by the
                        ' test below.
                        If dataRow.Length > 0 Then dataRow.Remove(0, dataRow.Length)
                        dataRow.Append(sread.ReadLine())
                        If dataRow.ToString <> "" Then dataRows.Add(dataRow.ToString())
                    Loop

                End Using
            End Using

            ' Assigning to the function name sets the return value; the Using blocks have already
            ' closed the file at this point.
            GetImportData = dataRows

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False

            Throw New Exception("Error " & Err.Number & ": " & Err.Description, e)

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True

            Throw New Exception("Error " & Err.Number & ": " & Err.Description & e.StackTrace, e)

        End Try

    End Function


    ''' <summary>
    ''' Processes one raw data row and returns a three-element String array: the log text for the
    ''' row, the row state and the object name used in the log. The state is OK; Warning when the
    ''' object was handled but a later step such as an attribute, enabling, primary group or
    ''' deletion failed; Error when the row was skipped; Delayed when a new object's parent cannot
    ''' be reached yet; or 'Error n: text' when an unexpected exception escaped. The result never
    ''' ends with a line break.
    ''' </summary>
    Public Shared Function ImportData(ByVal curDataLine As String, ByVal curADixImportJobDef As ADixImportJobDef, ByVal curADixImportOp As ADixImportOp) As Array

        Dim updateLogEntry As New StringBuilder
        Dim curImportOpState As String = "OK"
        Dim transId As Guid = Guid.NewGuid()
        ' The opening line of a row carries sequence 0, and each further line of the row,
        ' including those written by the helpers, gets the next number.
        Dim sqnId As Integer = 0
        Dim attributeList As New ArrayList
        Dim curColumn As Integer
        Dim curADixResult() As String = {"", "", ""}
        Dim rpl As Boolean = False
        Dim del As Boolean = False
        ' Set once an Error line has been written; from then on no further step runs and no
        ' closing summary line is added.
        Dim hadPreviousError As Boolean = False
        ' Marks that CreateObject was called, which selects the 'created' wording of the summary
        ' line.
        Dim createdObject As Boolean = False
        ' Set when the parent of a new object cannot be found; such a row ends after its opening
        ' line with state Delayed and writes nothing to the directory.
        Dim delayObject As Boolean = False
        ' opMode and delPath receive two-element arrays {mode, value} from GetImportOperationMode
        ' and GetObjectPath2Delete.
        Dim opMode() As String = {"", ""}
        Dim delPath() As String = {"", ""}
        ' Starts as the whole raw line, so an exception raised before any column is read still
        ' names the row in its Error line; the branches below replace it with the object's path,
        ' key value or resolved path.
        Dim attribPath As String = curDataLine
        Dim mandatoryAttributesError As String = ""
        ' Helper results are arrays holding log text, state and sequence number, with CreateObject
        ' adding the new object's GUID path as a fourth element.
        Dim curAttributeArr() As String = {"", "", ""}
        Dim rdnAndParent() As String = {"", ""}
        Dim mandatoryAttributes As New Hashtable
        Dim curImportOp() As String = {"", "", "", ""}
        Dim deletionResult() As String = {"", "", ""}

        Try

            ' ParseDatarow returns an empty list when parsing fails, which is the first condition
            ' tested below.
            attributeList = ParseDatarow(curADixImportJobDef.ImpDel, curADixImportJobDef.ImpTextQual, curDataLine)

            ' The checks run in this order and only the first failing one is logged: an unparsable
            ' row, a field count that differs from Header, then for deletion files an empty key or
            ' an unknown deletion mode, then an empty path, then an empty key. Each skipped row
            ' gets two lines, an opening line with state '-' and the Error line; the first uses
            ' AppendLine and the second Append, so the result ends without a line break.
            If attributeList.Count = 0 Then
                ' Double quotes are removed from the name because the name goes between double
                ' quotes in its CSV field, where a quote inside it would end the field early.
                updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(curDataLine, """", "") & """,-,""Importing object..."",,,"))
                sqnId += 1
                updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(curDataLine, """", "") & """,Error,""Cannot parse the given datarow. Object will be skipped."",,,"))
                curImportOpState = "Error"
                hadPreviousError = True
            ElseIf attributeList.Count <> curADixImportOp.Header.Count Then
                ' The path field exists only when the row has more fields than the path position;
                ' for example, with PATH at index 2 and a row of 2 fields, the raw line is logged
                ' as the name instead.
                If attributeList.Count <= curADixImportOp.HPos_Path Then
                    attribPath = curDataLine
                Else
                    attribPath = attributeList.Item(curADixImportOp.HPos_Path)
                End If
                updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Importing object..."",,,"))
                sqnId += 1
                updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The number of items in the header is not equal to the number of items in the datarow. Object will be skipped."",,,"))
                curImportOpState = "Error"
                hadPreviousError = True

            ElseIf curADixImportOp.HPos_DelAttrib > -1 Then

                ' In a file with an ADIXDEL column, every row is a deletion identified only by its
                ' key field, and the path column is not consulted. With an empty key there is no
                ' name to show, so the log uses 'Unknown object'.
                If attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib) = "" Then 'DATAROW DOES NOT CONTAIN THE UPDATE KEY ATTRIBUTE VALUE
                    attribPath = "Unknown object"
                    updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Deleting object..."",,,"))
                    sqnId += 1
                    updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The update key attribute '" & curADixImportJobDef.UpdKeyAttrib & "' is empty. Object will be skipped."",,,"))
                    curImportOpState = "Error"
                    hadPreviousError = True

                ElseIf attributeList.Item(curADixImportOp.HPos_DelAttrib) <> "DELOBJ" And attributeList.Item(curADixImportOp.HPos_DelAttrib) <> "DELTREE" Then 'DELETION MODE IS UNKNOWN
                    ' The comparison is case-sensitive: only the exact upper-case words DELOBJ and
                    ' DELTREE are accepted, so 'delobj' is logged as an unknown mode and the row
                    ' is skipped.
                    attribPath = attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib)
                    updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Deleting object..."",,,"))
                    sqnId += 1
                    updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The object deletion mode '" & attributeList.Item(curADixImportOp.HPos_DelAttrib) & "' is unknown (must be DELOBJ or DELTREE. Object will be skipped.""" & "," & "," & ","))
                    curImportOpState = "Error"
                    hadPreviousError = True
                Else
                    ' A valid deletion row sets del, which bypasses the create and update branch
                    ' and sends the row to GetObjectPath2Delete below.
                    del = True
                End If

            ElseIf attributeList.Item(curADixImportOp.HPos_Path) = "" Then 'DATAROW CONTAINS NO UPDATE PATH VALUE
                ' The path field is empty here, so the raw line is the only name available for the
                ' log.
                attribPath = curDataLine
                updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Importing object..."",,,"))
                sqnId += 1
                updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The attribute 'path' is empty. Object will be skipped."",,,"))
                curImportOpState = "Error"
                hadPreviousError = True

            ElseIf curADixImportOp.HPos_UpdKeyAttrib > -1 AndAlso attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib) = "" Then    'DATAROW DOES NOT CONTAIN THE UPDATE KEY ATTRIBUTE VALUE
                ' This test applies only when the file has a key column; without one, the path
                ' alone identifies the object in GetImportOperationMode.
                attribPath = attributeList.Item(curADixImportOp.HPos_Path)
                updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Importing object..."",,,"))
                sqnId += 1
                updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The update key attribute '" & curADixImportJobDef.UpdKeyAttrib & "' is empty. Object will be skipped."",,,"))
                curImportOpState = "Error"
                hadPreviousError = True

            End If

            ' Runs only for rows that passed every check above and are not deletions.
            If Not (hadPreviousError) And Not (del) Then

                ' Without a key column the path column serves as the key, and
                ' GetImportOperationMode then decides between update and create by whether that
                ' path exists.
                If curADixImportOp.HPos_UpdKeyAttrib = -1 Then
                    opMode = GetImportOperationMode(attributeList.Item(curADixImportOp.HPos_Path), attributeList.Item(curADixImportOp.HPos_Path), "PATH")
                Else
                    ' With a key column the key value is looked up. For a key other than PATH, the
                    ' result is a bindable path or ERROR, never CREATE, so new objects are created
                    ' only when the key is PATH or the file has no key column.
                    opMode = GetImportOperationMode(attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib), attributeList.Item(curADixImportOp.HPos_Path), curADixImportJobDef.UpdKeyAttrib)
                End If

                ' opMode(0) is UPDATE, CREATE or ERROR, and opMode(1) is either the path to bind
                ' to or, for ERROR, a message already wrapped in double quotes.
                Select Case opMode(0)

                    Case "UPDATE"

                        'TAKES THE FULL PATH FOR UPDATING

                        attribPath = opMode(1)
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Updating object..."",,,"))


                        'UPDATES THE ATTRIBUTES OF AN EXISTING OBJECT

                        rpl = False

                        ' Path, class and key fields only locate or type the object and are not
                        ' written as attributes. Empty fields are skipped, so an empty cell leaves
                        ' its attribute untouched, and clearing an attribute needs the \CLR\
                        ' marker that UpdateObject handles.
                        For curColumn = 0 To attributeList.Count - 1
                            If Not (curColumn = curADixImportOp.HPos_Path) And Not (curColumn = curADixImportOp.HPos_Class) And Not (curColumn = curADixImportOp.HPos_UpdKeyAttrib) Then
                                If attributeList.Item(curColumn) <> "" Then
                                    curAttributeArr = UpdateObject(attribPath, curADixImportOp.Header(curColumn), attributeList.Item(curColumn), transId.ToString(), sqnId, curADixImportJobDef)
                                    updateLogEntry.AppendLine(curAttributeArr(0))
                                    ' UpdateObject returns the sequence number it reached, so the
                                    ' next line continues the count. A failed attribute turns the
                                    ' row into a Warning, but the remaining columns are still
                                    ' written.
                                    sqnId = curAttributeArr(2)
                                    If curAttributeArr(1).ToUpper = "ERROR" Then curImportOpState = "Warning"
                                End If
                            End If
                        Next

                    Case "CREATE"

                        attribPath = opMode(1)
                        ' For CREATE, opMode(1) is the path column value that
                        ' GetImportOperationMode did not find in the directory.
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Creating object..."",,,"))


                        'CHECKS IF OBJECT DOES NOT EXIST AND CREATES IT

                        If Not (curADixImportJobDef.CreateNewObj) Then
                            ' Each guard below increments sqnId for its own Error line and sets
                            ' hadPreviousError, so only the first failing precondition is logged
                            ' and the later guards are skipped.
                            sqnId += 1
                            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The creation of new objects has been disabled. Object will be skipped."",,,"))
                            curImportOpState = "Error"
                            hadPreviousError = True
                        End If

                        ' A class column is needed because its value selects the class definition
                        ' and is the object class handed to CreateObject.
                        If Not (hadPreviousError) AndAlso curADixImportOp.HPos_Class = -1 Then
                            sqnId += 1
                            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The object cannot be created, because the import file does not contain the attribute 'class'. Object will be skipped."",,,"))
                            curImportOpState = "Error"
                            hadPreviousError = True
                        End If

                        ' An empty definitions table means no class can be checked, so every
                        ' create in this file is refused with this message.
                        If Not (hadPreviousError) AndAlso curADixImportOp.ObjClassDefs.Count = 0 Then
                            sqnId += 1
                            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The object cannot be created, because no object class definitions are available. Object will be skipped."",,,"))
                            curImportOpState = "Error"
                            hadPreviousError = True
                        End If

                        ' The lookup uses the upper-cased class name, matching the upper-cased
                        ' keys that GetObjectClassDefs stores; for example, 'User' and 'USER' both
                        ' find the USER definition.
                        If Not (hadPreviousError) AndAlso Not (curADixImportOp.ObjClassDefs.ContainsKey(attributeList.Item(curADixImportOp.HPos_Class).ToString().ToUpper())) Then
                            sqnId += 1
                            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The object cannot be created, because no object class definition exists for object class '" & attributeList.Item(curADixImportOp.HPos_Class) & "'. Object will be skipped.""" & "," & "," & ","))
                            curImportOpState = "Error"
                            hadPreviousError = True

                        End If

                        If Not (hadPreviousError) Then

                            ' Each mandatory attribute has to be a column of the file; the test
                            ' uses Header, not this row's values, so a mandatory column with an
                            ' empty field in this row still passes here.
                            mandatoryAttributesError = CheckMandatoryAttributes(curADixImportOp.ObjClassDefs(attributeList.Item(curADixImportOp.HPos_Class).ToString().ToUpper()), curADixImportOp.Header)
                            If mandatoryAttributesError <> "" Then
                                sqnId += 1
                                updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error,""The object cannot be created, because the import file does not contain the mandatory attribute '" & mandatoryAttributesError & "'. Object will be skipped."",,,"))
                                curImportOpState = "Error"
                                hadPreviousError = True
                            Else
                                Try
                                    ' Splits the path field into the relative name and the parent;
                                    ' the parent has to exist already, because CreateObject adds
                                    ' the new object as a child of it.
                                    rdnAndParent = ADix.GetRDNFromDN(attributeList.Item(curADixImportOp.HPos_Path).ToString())
                                    ' An empty parent, a parent that cannot be found and any
                                    ' exception while splitting or checking all mark the row
                                    ' Delayed instead of Error, so it ends without a summary line
                                    ' and returns that state to the caller.
                                    If rdnAndParent(1) = "" Then
                                        delayObject = True
                                        curImportOpState = "Delayed"
                                    Else
                                        If DirectoryEntry.Exists("LDAP://" & rdnAndParent(1)) Then
                                            delayObject = False
                                        Else
                                            delayObject = True
                                            curImportOpState = "Delayed"
                                        End If
                                    End If
                                Catch ex As Exception
                                    delayObject = True
                                    curImportOpState = "Delayed"
                                End Try
                            End If
                        End If

                        If Not (hadPreviousError) And Not (delayObject) Then

                            createdObject = True

                            'GENERATES A HASHTABLE CONTAINING THE MANDATORY ATTRIBUTES

                            mandatoryAttributes = GetMandatoryAttributes(curADixImportOp.ObjClassDefs(attributeList.Item(curADixImportOp.HPos_Class).ToString().ToUpper()), curADixImportOp.Header, attributeList)

                            'CREATES THE OBJECT

                            curImportOp = CreateObject(rdnAndParent(0), rdnAndParent(1), mandatoryAttributes, attributeList(curADixImportOp.HPos_Class), transId.ToString(), sqnId, curADixImportJobDef)
                            ' CreateObject writes the mandatory values in the same commit that
                            ' creates the object and returns log text, state, sequence number and
                            ' the new object's GUID path, in that order. Its state replaces the
                            ' row state, so an enabling failure reported as Warning carries
                            ' through to the summary.
                            updateLogEntry.AppendLine(curImportOp(0))
                            curImportOpState = curImportOp(1)
                            sqnId = curImportOp(2)

                            ' A failed create stops the row: no further attributes are written,
                            ' and no summary line follows the CreateObject error line.
                            If curImportOpState.ToUpper = "ERROR" Then
                                hadPreviousError = True
                            Else

                                ' Computers get their group membership set right after creation;
                                ' the group DN comes from ADix.GetDomainComputersGroupDN for the
                                ' object's path, and the computer's DN is rebuilt from the
                                ' relative name and the parent.
                                If attributeList.Item(curADixImportOp.HPos_Class).ToString().ToUpper = "COMPUTER" Then
                                    'SETS COMPUTER TO HAVE PRIMARYGROUP ACCORDING TO NAMING CONVENTION

                                    curAttributeArr = SetComputerPrimaryGroup(rdnAndParent(0) & "," & rdnAndParent(1), ADix.GetDomainComputersGroupDN(attribPath), transId.ToString(), sqnId)
                                    updateLogEntry.AppendLine(curAttributeArr(0))
                                    sqnId = curAttributeArr(2)
                                    If curAttributeArr(1).ToUpper = "ERROR" Then curImportOpState = "Warning"
                                End If

                                'ADD FOLLOWING ATTRIBUTES TO CREATED OBJECT ($true/$false, Unicode Strings

                                For curColumn = 0 To attributeList.Count - 1
                                    ' The remaining columns are written after creation through the
                                    ' GUID path that CreateObject returned, so a CN or OU column
                                    ' that renames the object does not break the binds of later
                                    ' columns. Mandatory columns were already written by the
                                    ' create and are skipped through the keys of
                                    ' mandatoryAttributes.
                                    If Not (curColumn = curADixImportOp.HPos_Path) And Not (curColumn = curADixImportOp.HPos_Class) And Not (curColumn = curADixImportOp.HPos_UpdKeyAttrib) Then
                                        ' check if the value is empty
                                        If attributeList.Item(curColumn) <> "" Then
                                            If Not (mandatoryAttributes.ContainsKey(curADixImportOp.Header(curColumn).ToString().ToUpper())) Then
                                                curAttributeArr = UpdateObject(curImportOp(3), curADixImportOp.Header(curColumn), attributeList.Item(curColumn), transId.ToString(), sqnId, curADixImportJobDef)
                                                updateLogEntry.AppendLine(curAttributeArr(0))
                                                sqnId = curAttributeArr(2)
                                                If curAttributeArr(1).ToUpper = "ERROR" Then curImportOpState = "Warning"
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                        End If

                    ' ERROR from the lookup: opMode(1) already holds a message wrapped in double
                    ' quotes, so it is inserted into the CSV field without adding quotes.
                    Case "ERROR"

                        attribPath = attributeList.Item(curADixImportOp.HPos_Path)
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Importing object..."",,,"))
                        sqnId += 1
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error," & opMode(1) & ",,,"))
                        curImportOpState = "Error"
                        hadPreviousError = True

                End Select

            ElseIf del Then
                ' Deletions look up the object by key only; the result is DELETE with a bindable
                ' path or ERROR with a quoted message.
                delPath = GetObjectPath2Delete(attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib), curADixImportJobDef.UpdKeyAttrib)

                Select Case delPath(0)

                    Case "DELETE"
                        attribPath = delPath(1)
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Deleting object..."",,,"))
                        ' The ADIXDEL value, already checked to be DELOBJ or DELTREE, selects
                        ' between deleting the single object and deleting it with its whole
                        ' subtree.
                        deletionResult = DeleteObject(attribPath, attributeList.Item(curADixImportOp.HPos_DelAttrib), transId.ToString(), sqnId)
                        updateLogEntry.AppendLine(deletionResult(0))
                        sqnId = deletionResult(2)
                        ' A failed deletion is reported as Warning rather than Error, so the
                        ' summary line still follows, saying the object could not be deleted.
                        If deletionResult(1).ToUpper = "ERROR" Then curImportOpState = "Warning"


                    Case "ERROR"
                        ' The key value is the only name known for an object that could not be
                        ' resolved, so it names the row in the log.
                        attribPath = attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib)
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,-,""Deleting object..."",,,"))
                        sqnId += 1
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error," & delPath(1) & ",,,"))
                        curImportOpState = "Error"
                        hadPreviousError = True

                End Select

            End If

            ' The summary line is written only for rows that were handled without an Error line
            ' and were not delayed.
            If Not (hadPreviousError) AndAlso Not (delayObject) Then

                sqnId += 1

                If Not (del) Then

                    'Adds the path of the import file if it differs from the path of the processed object

                    If attribPath.ToUpper <> attributeList.Item(curADixImportOp.HPos_Path).ToString.ToUpper Then
                        attribPath = attributeList.Item(curADixImportOp.HPos_Path).ToString() & " [" & attribPath & "]"
                    End If

                Else

                    'Adds the key attribute value of the delete file if it differs from the path of the deleted object

                    If attribPath.ToUpper <> attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib).ToString.ToUpper Then
                        ' For deletions, the key value is put in front of the deleted object's
                        ' path in the same way.
                        attribPath = attributeList.Item(curADixImportOp.HPos_UpdKeyAttrib).ToString() & " [" & attribPath & "]"
                    End If

                End If

                'FORMAT OUTPUT STRING

                If createdObject Then
                    ' State OK means no helper reported a problem; any Warning set by an
                    ' attribute, enabling or primary group failure selects the second wording.
                    If curImportOpState = "OK" Then
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,OK,""Object successfully created."",,,"))
                    Else
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Warning,""Object successfully created, but some attributes/attribute values were not updated."",,,"))
                    End If
                ElseIf del Then
                    If curImportOpState = "OK" Then
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,OK,""Object successfully deleted."",,,"))
                    Else
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Warning,""Object could not be deleted."",,,"))
                    End If
                Else
                    If curImportOpState = "OK" Then
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,OK,""Object successfully updated."",,,"))
                    Else
                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Warning,""Some attributes/attribute values were not updated."",,,"))
                    End If
                End If
            End If


        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False

            ' Unexpected exceptions still produce a row result: the state becomes 'Error n: text'
            ' with line breaks and quotes removed so it fits on one line, and a final Error line
            ' names the row by whatever attribPath held at that moment.
            sqnId += 1
            curImportOpState = "Error " & Err.Number & ": " & Regex.Replace(Err.Description, "\r|\n|""", "")
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error," & Regex.Replace("""Error " & Err.Number & ": " & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "") & ",,,"))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True

            sqnId += 1
            curImportOpState = "Error " & Err.Number & ": " & Regex.Replace(Err.Description & e.StackTrace, "\r|\n|""", "")
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transId.ToString() & "," & sqnId & ",""" & Regex.Replace(attribPath, """", "") & """,Error," & Regex.Replace("""Error " & Err.Number & ": " & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "") & ",,,"))

        Finally

            ' Finally builds the result in every case, including after a caught exception, so the
            ' caller always receives all three elements.
            curADixResult(0) = updateLogEntry.ToString()
            curADixResult(1) = curImportOpState
            curADixResult(2) = attribPath
            ImportData = curADixResult

        End Try

    End Function

    ''' <summary>
    ''' Splits one raw row into its fields with the shared ADix CSV parser, using the job's
    ''' delimiter and text qualifier. Any parser exception is swallowed and the empty list is
    ''' returned, which ImportData logs as a row that cannot be parsed.
    ''' </summary>
    Public Shared Function ParseDatarow(ByVal delimiter As Char, ByVal quote As Char, ByVal datarow As String) As ArrayList
        'VARIABLE DECLARATION
        Dim attributeArrayList As New ArrayList

        'PARSES DATAROW INTO ARRAY
        Try
            Dim tmpReader As New StringReader(datarow)
            attributeArrayList = ADix.CTypeCSV2ArryList(tmpReader, delimiter, quote, ChrW(0), ChrW(0))

            Return attributeArrayList
        Catch e As Exception

            Return attributeArrayList

        End Try
    End Function

    'GETS THE IMPORT OPERATION MODE
    Public Shared Function GetImportOperationMode(ByVal updKeyAttribValue As String, ByVal pathValue As String, ByVal updKeyAttrib As String) As Array

        'VARIABLE DECLARATION

        Dim adixImportOpMode As String = ""
        Dim adixImportOpValue As String = ""
        Dim curADixObjectResult() As String = {"", ""}

        ' Returns a two-element array: the mode UPDATE, CREATE or ERROR, and either the path to
        ' bind to or an error message already wrapped in double quotes for the log. With key PATH
        ' the path field is tested directly and a missing object means CREATE; with GUIDPATH the
        ' key value itself is a bindable path and a missing object is an error; with any other key
        ' the domain is searched and exactly one match is required. Exceptions become ERROR, with
        ' quotes and line breaks stripped from the text.
        Try
            Select Case updKeyAttrib.ToUpper()

                Case "PATH"
                    ' DirectoryEntry.Exists binds to the given path to test it, so the path field
                    ' has to hold a path it accepts; the value is passed as it stands apart from
                    ' upper-casing.
                    If DirectoryEntry.Exists(pathValue.ToUpper()) Then
                        adixImportOpMode = "UPDATE"
                    Else
                        adixImportOpMode = "CREATE"
                    End If
                    adixImportOpValue = pathValue


                Case "GUIDPATH"
                    ' GUIDPATH never yields CREATE; a GUID path that cannot be bound is reported
                    ' as an error for the row.
                    If DirectoryEntry.Exists(updKeyAttribValue.ToUpper()) Then
                        adixImportOpMode = "UPDATE"
                        adixImportOpValue = updKeyAttribValue
                    Else
                        adixImportOpMode = "ERROR"
                        adixImportOpValue = """Could not update object '" & updKeyAttribValue & "', because this object does not exist. Object will be skipped."""
                    End If

                Case Else

                    Dim curSearchResultCollection As SearchResultCollection
                    ' Binds to the default naming context taken from the shared RootDSE settings,
                    ' so the subtree search covers the whole domain partition.
                    Using rootDsEntry As New DirectoryEntry()
                        rootDsEntry.AuthenticationType = AuthenticationTypes.Secure
                        rootDsEntry.Path = "LDAP://" & ADix.objADixADRootDSE.defaultNamingContext
                        ' RefreshCache forces the bind now, so an unreachable domain fails inside
                        ' the Try and is reported as ERROR for this row.
                        rootDsEntry.RefreshCache(New String() {"objectGUID"})
                        Using adixImportSearcher As New DirectorySearcher(rootDsEntry)
                            adixImportSearcher.CacheResults = False
                            ' Only the value is escaped; the attribute name from the job
                            ' definition is inserted as it stands. For example, key employeeID
                            ' with value 'A(1)' gives the filter '(employeeID=A\281\29)'.
                            adixImportSearcher.Filter = "(" & updKeyAttrib & "=" & EscapeLdapFilterValue(updKeyAttribValue) & ")"
                            adixImportSearcher.SearchScope = SearchScope.Subtree
                            ' Setting a page size turns on paged searching, so FindAll returns
                            ' every match rather than stopping at the server's size limit; only
                            ' the count and objectGUID are used, so objectGUID is the only
                            ' attribute loaded.
                            adixImportSearcher.PageSize = 1000
                            ' Referrals are not chased, so objects in other domains are not found.
                            adixImportSearcher.ReferralChasing = ReferralChasingOption.None
                            adixImportSearcher.PropertiesToLoad.AddRange(New String() {"objectGUID"})
                            curSearchResultCollection = adixImportSearcher.FindAll()
                        End Using
                    End Using

                    ' Zero matches and several matches are both errors, because an update has to
                    ' hit exactly one object. With one match, the object is addressed by a GUID
                    ' path, which stays valid if a later column renames it.
                    Select Case curSearchResultCollection.Count
                        Case 0
                            adixImportOpMode = "ERROR"
                            adixImportOpValue = """Could not update object, because no object to update was found (" & updKeyAttrib & "=" & updKeyAttribValue & "). Object will be skipped."""

                        Case 1
                            adixImportOpMode = "UPDATE"
                            adixImportOpValue = "LDAP://<GUID=" & ADix.CTypeObjectGUID2String(curSearchResultCollection(0).Properties("objectGUID")(0)) & ">"

                        Case Else
                            adixImportOpMode = "ERROR"
                            adixImportOpValue = """Could not update object, because multiple objects to update were found (" & updKeyAttrib & "=" & updKeyAttribValue & "). Object will be skipped."""

                    End Select
                    ' The result collection holds unmanaged search resources and is disposed once
                    ' the count and the GUID have been read.
                    curSearchResultCollection.Dispose()

            End Select

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
            adixImportOpMode = "ERROR"
            adixImportOpValue = Regex.Replace("""Error while determining import operation mode: " & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "")

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
            adixImportOpMode = "ERROR"
            adixImportOpValue = Regex.Replace("""Error while determining import operation mode: " & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "")

        Finally
            curADixObjectResult(0) = adixImportOpMode
            curADixObjectResult(1) = adixImportOpValue
            GetImportOperationMode = curADixObjectResult
        End Try

    End Function


    'GETS THE OBJECT PATH TO DELETE

    Public Shared Function GetObjectPath2Delete(ByVal updKeyAttribValue As String, ByVal updKeyAttrib As String) As Array

        'VARIABLE DECLARATION

        Dim adixImportOpMode As String = ""
        Dim adixImportOpValue As String = ""
        Dim curADixObjectResult() As String = {"", ""}
        Dim curDirectoryEntry As DirectoryEntry

        ' Resolves the key value of a deletion row to a path and returns {DELETE, path} or {ERROR,
        ' quoted message}. Unlike GetImportOperationMode, a PATH key takes its value from the key
        ' field, and a missing object is an error, since nothing is created here. Errors while
        ' binding or searching become ERROR with quotes and line breaks removed.
        Try
            Select Case updKeyAttrib.ToUpper()

                Case "PATH"
                    If DirectoryEntry.Exists(updKeyAttribValue.ToUpper()) Then
                        adixImportOpMode = "DELETE"
                        adixImportOpValue = updKeyAttribValue
                    Else
                        adixImportOpMode = "ERROR"
                        adixImportOpValue = """Could not delete object '" & updKeyAttribValue & "', because this object does not exist. Object will be skipped."""
                    End If


                Case "GUIDPATH"
                    If DirectoryEntry.Exists(updKeyAttribValue.ToUpper()) Then
                        curDirectoryEntry = New DirectoryEntry(updKeyAttribValue, Nothing, Nothing, AuthenticationTypes.Secure)

                        Using curDirectoryEntry
                            curDirectoryEntry.RefreshCache(New String() {"distinguishedName"})
                            adixImportOpValue = "LDAP://" & curDirectoryEntry.Properties("distinguishedName").Value.ToString()

                        End Using
                        adixImportOpMode = "DELETE"
                    Else
                        adixImportOpMode = "ERROR"
                        adixImportOpValue = """Could not delete object '" & updKeyAttribValue & "', because this object does not exist. Object will be skipped."""
                    End If


                Case Else

                    Dim curSearchResultCollection As SearchResultCollection
                    Using rootDsEntry As New DirectoryEntry()
                        rootDsEntry.AuthenticationType = AuthenticationTypes.Secure
                        rootDsEntry.Path = "LDAP://" & ADix.objADixADRootDSE.defaultNamingContext
                        rootDsEntry.RefreshCache(New String() {"distinguishedName"})

                        Using adixImportSearcher As New DirectorySearcher(rootDsEntry)
                            adixImportSearcher.CacheResults = False
                            adixImportSearcher.Filter = "(" & updKeyAttrib & "=" & EscapeLdapFilterValue(updKeyAttribValue) & ")"
                            adixImportSearcher.SearchScope = SearchScope.Subtree
                            adixImportSearcher.PageSize = 1000
                            adixImportSearcher.ReferralChasing = ReferralChasingOption.None
                            ' The same search as for updates but without PropertiesToLoad, since
                            ' only each result's Path is used.
                            curSearchResultCollection = adixImportSearcher.FindAll()
                        End Using
                    End Using

                    Select Case curSearchResultCollection.Count

                        Case 0
                            adixImportOpMode = "ERROR"
                            adixImportOpValue = """Could not delete object, because this object does not exist (" & updKeyAttrib & "=" & updKeyAttribValue & "). Object will be skipped."""

                        Case 1
                            adixImportOpMode = "DELETE"
                            ' SearchResult.Path is a complete ADsPath that DeleteObject can bind
                            ' to directly.
                            adixImportOpValue = curSearchResultCollection(0).Path

                        Case Else
                            adixImportOpMode = "ERROR"
                            adixImportOpValue = """Could not delete object, because multiple objects to delete where found (" & updKeyAttrib & "=" & updKeyAttribValue & "). Object will be skipped."""

                    End Select
                    curSearchResultCollection.Dispose()

            End Select

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
            adixImportOpMode = "ERROR"
            adixImportOpValue = Regex.Replace("""Error while determining object path: " & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "")

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
            adixImportOpMode = "ERROR"
            adixImportOpValue = Regex.Replace("""Error while determining object path: " & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "")

        Finally
            curADixObjectResult(0) = adixImportOpMode
            curADixObjectResult(1) = adixImportOpValue
            GetObjectPath2Delete = curADixObjectResult
        End Try

    End Function

    ''' <summary>
    ''' Returns the first name in the ';'-separated definition that is not a column of the file, or
    ''' an empty string when all are present. Header holds upper-case names, so the test ignores
    ''' case and the name is returned as written in the definition; for example, 'cn;sAMAccountName'
    ''' with header {PATH, CLASS, CN} returns 'sAMAccountName'. An exception returns its message,
    ''' which ImportData then reports as if it were a missing attribute name.
    ''' </summary>
    Private Shared Function CheckMandatoryAttributes(ByVal mandatoryAttributes As String, ByVal header As ArrayList) As String

        Dim retString As String = ""
        Dim curMandatoryAttribute As String

        Try

            For Each curMandatoryAttribute In Split(mandatoryAttributes, ";")

                If header.Contains(curMandatoryAttribute.ToUpper()) Then
                    ' Reset to empty for each name found, and the loop stops at the first absent
                    ' one, so only one missing name is reported even when several are absent.
                    retString = ""
                Else
                    retString = curMandatoryAttribute
                    Exit For
                End If

            Next

        Catch ex As Exception

            retString = ex.Message

        Finally

            CheckMandatoryAttributes = retString

        End Try

    End Function

    ''' <summary>
    ''' Maps each mandatory name that is a column of the file, upper-cased, to this row's field at
    ''' that column, adding a name listed twice only once. For example, 'cn;sAMAccountName' with
    ''' header {PATH, CLASS, CN, SAMACCOUNTNAME} and row {p, user, Ann, ann1} gives CN mapped to
    ''' 'Ann' and SAMACCOUNTNAME to 'ann1'. ImportData also uses the keys to skip these columns
    ''' after creation; errors are swallowed and the table built so far is returned.
    ''' </summary>
    Private Shared Function GetMandatoryAttributes(ByVal mandatoryAttributes As String, ByVal header As ArrayList, ByVal dataRow As ArrayList) As Hashtable

        Dim retHashTable As New Hashtable
        Dim curMandatoryAttribute As String

        Try

            For Each curMandatoryAttribute In Split(mandatoryAttributes, ";")

                If header.Contains(curMandatoryAttribute.ToUpper()) AndAlso Not (retHashTable.ContainsKey(curMandatoryAttribute.ToUpper)) Then
                    ' header.IndexOf finds the first column with that name, so if a column name is
                    ' repeated, the first column's value is used.
                    retHashTable.Add(curMandatoryAttribute.ToUpper, dataRow(header.IndexOf(curMandatoryAttribute.ToUpper())))
                End If

            Next

        Catch ex As Exception
        Finally

            GetMandatoryAttributes = retHashTable

        End Try

    End Function

    'UPDATES AN EXISTING OBJECT
    Public Shared Function UpdateObject(ByVal objectPath As String, ByVal attribute As String, ByVal attributeValue As String, ByVal transactionID As String, ByVal sequenceID As String, ByVal curADixImportJobDef As ADixImportJobDef) As Array

        'VARIABLE DECLARATION

        Dim curAttributeArr() As String = {"OK", "", "OK"}
        ' The first element has two roles: during the loop it holds the state of the current value
        ' for its log line, and in Finally it is replaced by the collected log text.
        Dim updateLogEntry As New StringBuilder
        Dim finalLogState As String = "OK"
        Dim replTemp As String = "RPL"
        Dim curResult As String = "Attribute successfully updated."
        Dim curString As String = ""
        ' These two flags make the clear-before-import options act once per cell, before its first
        ' value, rather than before every value.
        Dim isMemberOfCleared As Boolean = False
        Dim isMemberCleared As Boolean = False
        Dim objectDN As String = ""
        Dim impSamMember As String = ""
        Dim impSamMemberOf As String = ""
        Dim byGuid As Boolean = False
        Dim byOctetString As Boolean = False
        Dim attribVal As Array

        ' Writes one cell to one attribute of the object at objectPath and returns {log text,
        ' final state, sequence number}. The cell is split on the multi-value delimiter, and each
        ' value is written and committed separately with its own log line, so a failing value is
        ' logged and the rest still run, while finalLogState stays Error once any value fails.
        ' Group links, renames, passwords, security settings, Remote Desktop settings and photo
        ' files get their own branches; any other attribute is written as text, GUID bytes,
        ' octet-string bytes or a Boolean.
        Try

            ' evaluate attribute mode
            attribVal = Split(attributeValue, curADixImportJobDef.ImpMValDel)
            ' Only the first value is checked for a marker. With '|' as the multi-value delimiter,
            ' '\ADD\a|b' adds a and b, '\CLR\' on its own clears the attribute, and 'a|b' replaces
            ' the existing values with a and b; '\CLR\x' is longer than the marker, so it stays a
            ' replace with that literal text.
            Select Case Mid(attribVal(0), 1, 5).ToUpper()
                Case "\ADD\"
                    replTemp = "ADD"
                    ' remove the mode prefix from the first value
                    If Len(attribVal(0)) > 5 Then
                        ' Removes the five marker characters so only the value remains; for
                        ' example, '\ADD\a' becomes 'a'.
                        attribVal(0) = (attribVal(0)).ToString().Remove(0, 5)
                    End If

                Case "\CLR\"
                    If Len(attribVal(0)) = 5 Then
                        replTemp = "CLR"
                    End If

                Case Else
                    replTemp = "RPL"

            End Select

            Dim curDirectoryEntry As DirectoryEntry

            ' Passing Nothing for user and password with Secure authentication binds as the
            ' current Windows identity.
            curDirectoryEntry = New DirectoryEntry(objectPath, Nothing, Nothing, AuthenticationTypes.Secure)

            Using curDirectoryEntry

                ' Loads only the attribute being written, so that Clear, Add and Value act on its
                ' current values on the server.
                curDirectoryEntry.RefreshCache(New String() {attribute})

                ' get DN of the DirectoryEntry
                If curDirectoryEntry.Properties("distinguishedName").Value IsNot Nothing Then
                    ' The DN is the form that group member lists hold, so it is needed when this
                    ' object is added to or removed from groups below.
                    objectDN = curDirectoryEntry.Properties("distinguishedName").Value.ToString()
                Else
                    objectDN = ""
                End If

                ' byGuid and byOctetString are set when the attribute is named in the
                ' ';'-separated ConvStr2GUIDAttrib or ConvStr2OctetStrAttrib list. Their values are
                ' converted to bytes before being written.
                For Each strAttribName As String In Split(ADix.objADixImportSettings.ConvStr2GUIDAttrib, ";")
                    If attribute.ToUpper() = strAttribName.ToUpper() Then
                        byGuid = True
                    End If
                Next

                For Each strAttribName As String In Split(ADix.objADixImportSettings.ConvStr2OctetStrAttrib, ";")
                    If attribute.ToUpper() = strAttribName.ToUpper() Then
                        byOctetString = True
                    End If
                Next

                'ATTRIBUTE ARRAY LOOP
                For Each curString In attribVal

                    'REFRESHES THE ATTRIBUTES OF THE DIRECTORY ENTRY

                    curDirectoryEntry.RefreshCache(New String() {attribute})

                    ' Each value has its own Try, so an exception marks only that value as Error,
                    ' and the loop goes on with the next value.
                    Try
                        'SETS SUCCESSFUL LOG OUTPUT AS DEFAULT - THIS GETS OVERWRITTEN IF ERROR OCCURS

                        curAttributeArr(0) = "OK"

                        'MODIFIES ATTRIBUTES ACCORDING TO MODIFICATION PROFILE

                        Select Case attribute.ToUpper


                            'ACTIONS IF ATTRIBUTE IS MEMBEROF

                            Case "MEMBEROF"
                                'CLEARS ALL MEMBEROF ITEMS FROM THE DIRECTORY ENTRY

                                If curADixImportJobDef.ClrMemberOf Then
                                    ' memberOf is maintained by the directory from the groups'
                                    ' member lists. It is cleared by removing this object's DN
                                    ' from each group, and isMemberOfCleared makes that happen
                                    ' once per cell, before the first value.
                                    If Not isMemberOfCleared Then
                                        ' Clearing is skipped when the object belongs to no group.
                                        ' PropertyValueCollection.Value is a single string for one
                                        ' value and an array for several, which is why there are
                                        ' two branches.
                                        If Not curDirectoryEntry.Properties("memberOf").Value Is Nothing Then
                                            If curDirectoryEntry.Properties("memberOf").Count = 1 Then
                                                Using updDirectoryEntry As New DirectoryEntry()
                                                    updDirectoryEntry.Path = "LDAP://" & curDirectoryEntry.Properties("memberOf").Value
                                                    updDirectoryEntry.RefreshCache(New String() {"member"})
                                                    ' The object's DN is removed from the group's member
                                                    ' list and committed on the group; the object's
                                                    ' memberOf reflects this after the refresh below.
                                                    updDirectoryEntry.Properties("member").Remove(objectDN)
                                                    updDirectoryEntry.CommitChanges()
                                                End Using
                                            Else
                                                For Each curMemberOf As String In curDirectoryEntry.Properties("memberOf").Value
                                                    Using updDirectoryEntry As New DirectoryEntry()
                                                        updDirectoryEntry.Path = "LDAP://" & curMemberOf
                                                        updDirectoryEntry.RefreshCache(New String() {"member"})
                                                        updDirectoryEntry.Properties("member").Remove(objectDN)
                                                        updDirectoryEntry.CommitChanges()
                                                    End Using
                                                Next
                                            End If

                                            ' reset cache for attribute
                                            curDirectoryEntry.RefreshCache(New String() {attribute})
                                        End If


                                        ' The clear gets its own log line with an empty value,
                                        ' written before the first group is added.
                                        curResult = "Attribute value(s) successfully cleared."
                                        sequenceID += 1
                                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " []""," & curAttributeArr(0) & ",""" & curResult & """"))
                                        isMemberOfCleared = True
                                    End If
                                End If

                                ' With ImpSam, the value is a sAMAccountName resolved to a DN
                                ' through GetDNfromSAM; otherwise it has to be a group DN already.
                                ' Either way, the object is added to that group's member list
                                ' rather than written to its own memberOf.
                                If curADixImportJobDef.ImpSam Then

                                    impSamMemberOf = GetDNfromSAM(curString)
                                    ' An empty DN means no match or a failed search; the value is
                                    ' logged as Error and nothing is written for it.
                                    If impSamMemberOf = "" Then
                                        curResult = "The DN for an object with sAMAccountName '" & ADix.EscapeDoubleQuote(curString) & "' could not be retrieved. There is no such object on the server."
                                        curAttributeArr(0) = "Error"
                                        finalLogState = "Error"
                                    Else
                                        Using updDirectoryEntry As New DirectoryEntry()
                                            updDirectoryEntry.Path = "LDAP://" & impSamMemberOf
                                            updDirectoryEntry.RefreshCache(New String() {"member"})
                                            updDirectoryEntry.Properties("member").Add(objectDN)
                                            updDirectoryEntry.CommitChanges()
                                        End Using
                                        curResult = "Attribute value successfully added."

                                    End If
                                Else
                                    Using updDirectoryEntry As New DirectoryEntry()
                                        updDirectoryEntry.Path = "LDAP://" & curString
                                        updDirectoryEntry.RefreshCache(New String() {"member"})
                                        updDirectoryEntry.Properties("member").Add(objectDN)
                                        updDirectoryEntry.CommitChanges()
                                    End Using
                                    curResult = "Attribute value successfully added."
                                End If


                                'ACTIONS IF ATTRIBUTE IS MEMBER

                            Case "MEMBER"

                                'CLEARS ALL MEMBERS OF ITEMS FROM THE DIRECTORY ENTRY

                                If curADixImportJobDef.ClrMember Then
                                    ' isMemberCleared limits the clearing to the first value of
                                    ' the cell. It is committed at once so the following adds
                                    ' start from an empty member list.
                                    If Not isMemberCleared Then
                                        ' Clearing and committing at once means the values of this
                                        ' cell replace the whole member list, and the refresh
                                        ' reloads the emptied attribute before the first add.
                                        curDirectoryEntry.Properties(attribute).Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curDirectoryEntry.CommitChanges()
                                        sequenceID += 1
                                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " []""," & curAttributeArr(0) & ",""" & curResult & """"))
                                        isMemberCleared = True
                                        curDirectoryEntry.RefreshCache(New String() {attribute})
                                    End If
                                End If

                                ' Member values go into this entry's own member attribute and are
                                ' committed by the general CommitChanges after the Select; with
                                ' ImpSam each name is turned into a DN first.
                                If curADixImportJobDef.ImpSam Then


                                    impSamMember = GetDNfromSAM(curString)

                                    If impSamMember = "" Then
                                        curResult = "The DN for an object with sAMAccountName '" & ADix.EscapeDoubleQuote(curString) & "' could not be retrieved. There is no such object on the server."
                                        curAttributeArr(0) = "Error"
                                        finalLogState = "Error"
                                    Else
                                        curDirectoryEntry.Properties(attribute).Add(impSamMember)
                                        curResult = "Attribute value successfully added."
                                    End If
                                Else
                                    curDirectoryEntry.Properties(attribute).Add(curString)
                                    curResult = "Attribute value successfully added."
                                End If

                            Case "CN"
                                ' CN is changed by a rename within the same parent, through a
                                ' fresh bind by DN, rather than by an attribute write; for
                                ' example, the value 'Ann Lee' renames the object to 'CN=Ann Lee'
                                ' under its current parent.
                                Using lDirectoryEntry As New DirectoryEntry("LDAP://" & CStr(curDirectoryEntry.Properties("distinguishedName").Value), Nothing, Nothing, AuthenticationTypes.Secure)
                                    lDirectoryEntry.MoveTo(lDirectoryEntry.Parent, "CN=" & curString)
                                    curResult = "Attribute successfully updated (object renamed)."
                                    lDirectoryEntry.CommitChanges()
                                End Using

                            Case "OU"
                                ' OU values are handled the same way, with the new relative name
                                ' built as 'OU=' plus the value.
                                Using lDirectoryEntry As New DirectoryEntry("LDAP://" & CStr(curDirectoryEntry.Properties("distinguishedName").Value), Nothing, Nothing, AuthenticationTypes.Secure)
                                    lDirectoryEntry.MoveTo(lDirectoryEntry.Parent, "OU=" & curString)
                                    curResult = "Attribute successfully updated (object renamed)."
                                    lDirectoryEntry.CommitChanges()
                                End Using

                            Case "USERPASSWORD"
                                ' SetPassword is invoked through ADSI and takes effect at once,
                                ' independent of the CommitChanges that follows the Select.
                                curDirectoryEntry.Invoke("SetPassword", New Object() {curString})
                                curResult = "Attribute successfully updated (password set)."

                            Case "ADIXMAN"
                                ' A column with this name is accepted but never written;
                                ' CreateObject also skips it as a mandatory attribute.
                                curResult = "Placeholder attribute skipped."

                            Case "PWDCANTCHANGE"
                                ' Accepts $TRUE, $FALSE, TRUE and FALSE in any letter case. Any
                                ' other value logs an Error and leaves through Exit Function;
                                ' Finally still assembles the result, but the remaining values of
                                ' the cell are not processed.
                                If Not (curString.ToUpper = "$TRUE") And Not (curString.ToUpper = "$FALSE") And Not (curString.ToUpper = "TRUE") And Not (curString.ToUpper = "FALSE") Then
                                    curResult = "The value of the attribute '" & attribute.ToLower & "' must be set either to '$True' or to '$False'."
                                    curAttributeArr(0) = "Error"
                                    finalLogState = "Error"
                                    sequenceID += 1
                                    updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & ",""" & curResult & """"))
                                    Exit Function
                                Else
                                    ' The security descriptor is read and written through the ADSI
                                    ' IADs interface of the native object rather than through
                                    ' ObjectSecurity.
                                    Dim lADsObject As ActiveDs.IADs = CType(curDirectoryEntry.NativeObject, ActiveDs.IADs)
                                    Dim lSD As ActiveDs.IADsSecurityDescriptor = CType(lADsObject.Get("ntSecurityDescriptor"), ActiveDs.IADsSecurityDescriptor)
                                    Dim myDacl As ActiveDs.IADsAccessControlList = CType(lSD.DiscretionaryAcl, ActiveDs.IADsAccessControlList)
                                    Dim permSet4everyone As Boolean = False
                                    Dim permSet4self As Boolean = False

                                    ' Only access entries with the object type given here are
                                    ' changed. The entries for the two trustees named in
                                    ' ADix.objADixPublic are switched to deny for true and to
                                    ' allow for false; both have to be present, otherwise an Error
                                    ' is logged and the descriptor is not written back.
                                    For Each ace As ActiveDs.IADsAccessControlEntry In myDacl
                                        If ace.ObjectType IsNot Nothing Then
                                            If ace.ObjectType.ToUpper = "{ab721a53-1e2f-11d0-9819-00aa0040529b}".ToUpper _
                                            Then
                                                If ace.Trustee = ADix.objADixPublic.AccEVERYONE Then
                                                    If curString.ToUpper = "$TRUE" Or curString.ToUpper = "TRUE" Then
                                                        ace.AceType = System.Security.AccessControl.AceType.AccessDeniedObject
                                                    Else
                                                        ace.AceType = System.Security.AccessControl.AceType.AccessAllowedObject
                                                    End If
                                                    permSet4everyone = True
                                                End If
                                                If ace.Trustee = ADix.objADixPublic.AccSELF Then
                                                    If curString.ToUpper = "$TRUE" Or curString.ToUpper = "TRUE" Then
                                                        ace.AceType = System.Security.AccessControl.AceType.AccessDeniedObject
                                                    Else
                                                        ace.AceType = System.Security.AccessControl.AceType.AccessAllowedObject
                                                    End If
                                                    permSet4self = True
                                                End If
                                            End If
                                        End If
                                    Next
                                    If Not (permSet4everyone) Or Not (permSet4self) Then
                                        curResult = "Could not set permissions on object for accounts '" & ADix.objADixPublic.AccEVERYONE & "/" & ADix.objADixPublic.AccSELF & "'."
                                        curAttributeArr(0) = "Error"
                                        finalLogState = "Error"
                                        sequenceID += 1
                                        updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & ",""" & curResult & """"))

                                        Exit Function

                                    Else
                                        ' Put and SetInfo write the changed descriptor at once.
                                        lADsObject.Put("ntSecurityDescriptor", lSD)
                                        lADsObject.SetInfo()
                                    End If


                                End If

                            Case "PROTECTOBJECTFROMDELETION"
                                If Not (curString.ToUpper = "$TRUE") And Not (curString.ToUpper = "$FALSE") And Not (curString.ToUpper = "TRUE") And Not (curString.ToUpper = "FALSE") Then
                                    curResult = "The value of the attribute '" & attribute.ToLower & "' must be set either to '$True' or to '$False'."
                                    curAttributeArr(0) = "Error"
                                    finalLogState = "Error"
                                    sequenceID += 1
                                    updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & ",""" & curResult & """"))
                                Else
                                    ' For true, deny rules for Delete and DeleteTree are added for
                                    ' the account EVERYONE; for false, matching rules are removed.
                                    ' The descriptor is saved by the CommitChanges right after.
                                    Dim oSD As ActiveDirectorySecurity = curDirectoryEntry.ObjectSecurity

                                    Dim accEVERYONEdel As New ActiveDirectoryAccessRule( _
                                    New System.Security.Principal.NTAccount("EVERYONE"), _
                                    ActiveDirectoryRights.Delete, _
                                    System.Security.AccessControl.AccessControlType.Deny)

                                    Dim accEVERYONEdelTree As New ActiveDirectoryAccessRule( _
                                        New System.Security.Principal.NTAccount("EVERYONE"), _
                                        ActiveDirectoryRights.DeleteTree, _
                                        System.Security.AccessControl.AccessControlType.Deny)

                                    If curString.ToUpper = "$TRUE" Or curString.ToUpper = "TRUE" Then
                                        oSD.AddAccessRule(accEVERYONEdel)
                                        oSD.AddAccessRule(accEVERYONEdelTree)
                                    Else
                                        oSD.RemoveAccessRule(accEVERYONEdel)
                                        oSD.RemoveAccessRule(accEVERYONEdelTree)
                                    End If

                                    curDirectoryEntry.CommitChanges()
                                End If


                            Case "ALLOWLOGON"
                                ' Remote Desktop settings are set through the ADsTSUserEx
                                ' interface of the native object and written at once by SetInfo.
                                ' Only CLR is handled specially, writing Nothing here; ADD and
                                ' replace both write the value as given.
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)
                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.AllowLogon = curString
                                ' CObj makes SetInfo a late-bound call on the same native object.
                                CObj(RDPIntf).SetInfo()


                            Case "BROKENCONNECTIONACTION"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.BrokenConnectionAction = curString
                                CObj(RDPIntf).SetInfo()


                            Case "CONNECTCLIENTDRIVESATLOGON"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.ConnectClientDrivesAtLogon = curString
                                CObj(RDPIntf).SetInfo()


                            Case "CONNECTCLIENTPRINTERSATLOGON"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.ConnectClientPrintersAtLogon = curString
                                CObj(RDPIntf).SetInfo()


                            Case "DEFAULTTOMAINPRINTER"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.DefaultToMainPrinter = curString
                                CObj(RDPIntf).SetInfo()


                            Case "ENABLEREMOTECONTROL"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.EnableRemoteControl = curString
                                CObj(RDPIntf).SetInfo()


                            Case "MAXCONNECTIONTIME"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.MaxConnectionTime = curString
                                CObj(RDPIntf).SetInfo()


                            Case "MAXDISCONNECTIONTIME"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.MaxDisconnectionTime = curString
                                CObj(RDPIntf).SetInfo()


                            Case "MAXIDLETIME"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.MaxIdleTime = curString
                                CObj(RDPIntf).SetInfo()


                            Case "RECONNECTIONACTION"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = Nothing
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.ReconnectionAction = curString
                                CObj(RDPIntf).SetInfo()


                            Case "TERMINALSERVICESHOMEDIRECTORY"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        ' The string-valued settings from here on are cleared with
                                        ' an empty string rather than Nothing.
                                        curString = ""
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.TerminalServicesHomeDirectory = curString
                                CObj(RDPIntf).SetInfo()


                            Case "TERMINALSERVICESHOMEDRIVE"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = ""
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.TerminalServicesHomeDrive = curString
                                CObj(RDPIntf).SetInfo()


                            Case "TERMINALSERVICESINITIALPROGRAM"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = ""
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.TerminalServicesInitialProgram = curString
                                CObj(RDPIntf).SetInfo()


                            Case "TERMINALSERVICESPROFILEPATH"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = ""
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.TerminalServicesProfilePath = curString
                                CObj(RDPIntf).SetInfo()


                            Case "TERMINALSERVICESWORKDIRECTORY"
                                Dim RDPIntf As TSUSEREXLib.ADsTSUserEx = CType(curDirectoryEntry.NativeObject, TSUSEREXLib.ADsTSUserEx)

                                Select Case replTemp
                                    Case "CLR"
                                        curString = ""
                                        curResult = "Attribute value(s) successfully cleared."
                                End Select

                                RDPIntf.TerminalServicesWorkDirectory = curString
                                CObj(RDPIntf).SetInfo()

                            Case "ADIXTHUMBNAILPHOTO"
                                Select Case replTemp
                                    Case "CLR"
                                        curDirectoryEntry.Properties("thumbnailPhoto").Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curString = ""
                                    Case Else
                                        ' The value is the path of an image file whose bytes are
                                        ' stored in thumbnailPhoto; ADD and replace both set
                                        ' Value, overwriting any stored picture. Backslashes are
                                        ' doubled before the file check, and that doubled form is
                                        ' what the log line shows.
                                        curString = curString.Replace("\", "\\")
                                        If File.Exists(curString) Then
                                            Try
                                                curDirectoryEntry.Properties("thumbnailPhoto").Value = File.ReadAllBytes(curString)
                                            Catch ex As Exception
                                                curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End Try
                                        Else
                                            curResult = "Error: The file '" & curString & "' does not exist."
                                            curAttributeArr(0) = "Error"
                                            finalLogState = "Error"
                                        End If
                                End Select

                            ' Same handling as the thumbnail photo, writing the file's bytes to
                            ' thumbnailLogo.
                            Case "ADIXTHUMBNAILLOGO"
                                Select Case replTemp
                                    Case "CLR"
                                        curDirectoryEntry.Properties("thumbnailLogo").Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curString = ""
                                    Case Else
                                        curString = curString.Replace("\", "\\")
                                        If File.Exists(curString) Then
                                            Try
                                                curDirectoryEntry.Properties("thumbnailLogo").Value = File.ReadAllBytes(curString)
                                            Catch ex As Exception
                                                curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End Try
                                        Else
                                            curResult = "Error: The file '" & curString & "' does not exist."
                                            curAttributeArr(0) = "Error"
                                            finalLogState = "Error"
                                        End If
                                End Select

                            Case "ADIXJPEGPHOTO"
                                Select Case replTemp
                                    ' jpegPhoto can hold several pictures: ADD appends the file's
                                    ' bytes, CLR removes all of them, and a replace either
                                    ' overwrites with one file or, with several, starts from an
                                    ' emptied attribute.
                                    Case "ADD"
                                        curString = curString.Replace("\", "\\")
                                        If File.Exists(curString) Then
                                            Try
                                                curDirectoryEntry.Properties("jpegPhoto").Add(File.ReadAllBytes(curString))
                                                curResult = "Attribute value successfully added."
                                            Catch ex As Exception
                                                curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End Try
                                        Else
                                            curResult = "Error: The file '" & curString & "' does not exist."
                                            curAttributeArr(0) = "Error"
                                            finalLogState = "Error"
                                        End If
                                    Case "CLR"
                                        curDirectoryEntry.Properties("jpegPhoto").Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curString = ""
                                    Case Else
                                        ' With several values, the first one clears and commits,
                                        ' is then added, and switches replTemp to ADD, so the
                                        ' following files are appended to the emptied attribute.
                                        If attribVal.Length > 1 Then
                                            ' clear attribute
                                            curDirectoryEntry.Properties("jpegPhoto").Clear()
                                            curResult = "Attribute value(s) successfully cleared."
                                            curDirectoryEntry.CommitChanges()
                                            sequenceID += 1
                                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " []""," & curAttributeArr(0) & ",""" & curResult & """"))

                                            ' modify substitution value as addition
                                            replTemp = "ADD"

                                            curString = curString.Replace("\", "\\")
                                            If File.Exists(curString) Then
                                                Try
                                                    curDirectoryEntry.Properties("jpegPhoto").Add(File.ReadAllBytes(curString))
                                                    curResult = "Attribute value successfully added."
                                                Catch ex As Exception
                                                    curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                    curAttributeArr(0) = "Error"
                                                    finalLogState = "Error"
                                                End Try
                                            Else
                                                curResult = "Error: The file '" & curString & "' does not exist."
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End If
                                        Else
                                            curString = curString.Replace("\", "\\")
                                            If File.Exists(curString) Then
                                                Try
                                                    curDirectoryEntry.Properties("jpegPhoto").Value = File.ReadAllBytes(curString)
                                                Catch ex As Exception
                                                    curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                    curAttributeArr(0) = "Error"
                                                    finalLogState = "Error"
                                                End Try
                                            Else
                                                curResult = "Error: The file '" & curString & "' does not exist."
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End If
                                        End If
                                End Select

                            ' Same three modes as jpegPhoto, writing to the Photo attribute.
                            Case "ADIXPHOTO"
                                Select Case replTemp
                                    Case "ADD"
                                        curString = curString.Replace("\", "\\")
                                        If File.Exists(curString) Then
                                            Try
                                                curDirectoryEntry.Properties("Photo").Add(File.ReadAllBytes(curString))
                                                curResult = "Attribute value successfully added."
                                            Catch ex As Exception
                                                curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End Try
                                        Else
                                            curResult = "Error: The file '" & curString & "' does not exist."
                                            curAttributeArr(0) = "Error"
                                            finalLogState = "Error"
                                        End If
                                    Case "CLR"
                                        curDirectoryEntry.Properties("Photo").Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curString = ""
                                    Case Else
                                        If attribVal.Length > 1 Then
                                            ' clear attribute
                                            curDirectoryEntry.Properties("Photo").Clear()
                                            curResult = "Attribute value(s) successfully cleared."
                                            curDirectoryEntry.CommitChanges()
                                            sequenceID += 1
                                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " []""," & curAttributeArr(0) & ",""" & curResult & """"))

                                            ' modify substitution value as addition
                                            replTemp = "ADD"

                                            curString = curString.Replace("\", "\\")
                                            If File.Exists(curString) Then
                                                Try
                                                    curDirectoryEntry.Properties("Photo").Add(File.ReadAllBytes(curString))
                                                    curResult = "Attribute value successfully added."
                                                Catch ex As Exception
                                                    curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                    curAttributeArr(0) = "Error"
                                                    finalLogState = "Error"
                                                End Try
                                            Else
                                                curResult = "Error: The file '" & curString & "' does not exist."
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End If
                                        Else
                                            curString = curString.Replace("\", "\\")
                                            If File.Exists(curString) Then
                                                Try
                                                    curDirectoryEntry.Properties("Photo").Value = File.ReadAllBytes(curString)
                                                Catch ex As Exception
                                                    curResult = "Error: " & ex.Message.Replace("\", "\\")
                                                    curAttributeArr(0) = "Error"
                                                    finalLogState = "Error"
                                                End Try
                                            Else
                                                curResult = "Error: The file '" & curString & "' does not exist."
                                                curAttributeArr(0) = "Error"
                                                finalLogState = "Error"
                                            End If
                                        End If

                                End Select


                            ' For other attributes, names listed in the GUID or octet-string
                            ' settings have their values converted to bytes; otherwise $TRUE and
                            ' $FALSE in any case become Booleans, and the token \CRLF\ becomes a
                            ' line break, so 'Line1\CRLF\Line2' is stored as two lines.
                            Case Else
                                Select Case replTemp
                                    Case "ADD"
                                        If byGuid Then
                                            curDirectoryEntry.Properties(attribute).Add(GetGUIDfromString(curString))
                                        ElseIf byOctetString Then
                                            curDirectoryEntry.Properties(attribute).Add(GetOctetStringfromString(curString))
                                        Else
                                            If curString.ToUpper = "$TRUE" Then
                                                curDirectoryEntry.Properties(attribute).Add(True)
                                            ElseIf curString.ToUpper = "$FALSE" Then
                                                curDirectoryEntry.Properties(attribute).Add(False)
                                            Else
                                                curDirectoryEntry.Properties(attribute).Add(curString.Replace("\CRLF\", vbCrLf))
                                            End If
                                        End If
                                        curResult = "Attribute value successfully added."
                                    Case "CLR"
                                        curDirectoryEntry.Properties(attribute).Clear()
                                        curResult = "Attribute value(s) successfully cleared."
                                        curString = ""
                                    Case Else
                                        ' A replace with several values clears and commits first,
                                        ' adds the first value and switches to ADD so the rest are
                                        ' appended; for example, 'x|y' leaves exactly x and y,
                                        ' while a single value simply replaces whatever was there.
                                        If attribVal.Length > 1 Then
                                            ' clear attribute
                                            curDirectoryEntry.Properties(attribute).Clear()
                                            curResult = "Attribute value(s) successfully cleared."
                                            curDirectoryEntry.CommitChanges()
                                            sequenceID += 1
                                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " []""," & curAttributeArr(0) & ",""" & curResult & """"))

                                            ' add the value after clearing the attribute
                                            If byGuid Then
                                                curDirectoryEntry.Properties(attribute).Add(GetGUIDfromString(curString))
                                            ElseIf byOctetString Then
                                                curDirectoryEntry.Properties(attribute).Add(GetOctetStringfromString(curString))
                                            Else
                                                If curString.ToUpper = "$TRUE" Then
                                                    curDirectoryEntry.Properties(attribute).Add(True)
                                                ElseIf curString.ToUpper = "$FALSE" Then
                                                    curDirectoryEntry.Properties(attribute).Add(False)
                                                Else
                                                    curDirectoryEntry.Properties(attribute).Add(curString.Replace("\CRLF\", vbCrLf))
                                                End If
                                            End If
                                            curResult = "Attribute value successfully added."
                                            replTemp = "ADD"

                                        Else
                                            If byGuid Then
                                                curDirectoryEntry.Properties(attribute).Value = GetGUIDfromString(curString)
                                            ElseIf byOctetString Then
                                                curDirectoryEntry.Properties(attribute).Value = GetOctetStringfromString(curString)
                                            Else
                                                If curString.ToUpper = "$TRUE" Then
                                                    curDirectoryEntry.Properties(attribute).Value = True
                                                ElseIf curString.ToUpper = "$FALSE" Then
                                                    curDirectoryEntry.Properties(attribute).Value = False
                                                Else
                                                    curDirectoryEntry.Properties(attribute).Value = curString.Replace("\CRLF\", vbCrLf)
                                                End If
                                            End If
                                            curResult = "Attribute successfully updated."
                                        End If
                                End Select

                        End Select

                        ' One commit per value, then one log line carrying the attribute name and
                        ' the value in brackets, with its double quotes escaped by
                        ' ADix.EscapeDoubleQuote.
                        curDirectoryEntry.CommitChanges()
                        sequenceID += 1
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & ",""" & curResult & """"))

                    Catch e As Exception
                        ' When an inner exception is present, its text is logged instead of
                        ' Err.Description, for example the error raised by SetPassword under
                        ' Invoke; quotes and line breaks are removed so the message fits the
                        ' quoted CSV field.
                        If e.InnerException Is Nothing Then
                            curResult = Regex.Replace(Err.Description, """", "")
                        Else
                            curResult = Regex.Replace(e.InnerException.ToString(), """", "")
                        End If

                        curAttributeArr(0) = "Error"
                        finalLogState = "Error"
                        sequenceID += 1
                        updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & "," & Regex.Replace("""" & curResult & """", "\r|\n", "")))

                    End Try

                Next

            End Using

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False

            ' Reached for failures outside the per-value Try, such as binding to objectPath or
            ' loading an unknown attribute name; one Error line is written and no value of the
            ' cell is applied.
            curAttributeArr(0) = "Error"
            finalLogState = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & "," & Regex.Replace("""" & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "")))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True

            curAttributeArr(0) = "Error"
            finalLogState = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribute & " [" & ADix.EscapeDoubleQuote(curString) & "]""," & curAttributeArr(0) & "," & Regex.Replace("""" & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "")))

        Finally

            'REMOVES THE TRAILING LINE BREAK


            If Mid(updateLogEntry.ToString(), Len(updateLogEntry.ToString()) - 1, Len(updateLogEntry.ToString())) = vbCrLf Then
                ' Mid starting at length minus one yields the last two characters; when they are
                ' CRLF they are dropped, so ImportData adds the break with AppendLine without
                ' leaving a blank line. For example, 'a' CRLF 'b' CRLF becomes 'a' CRLF 'b'.
                curAttributeArr(0) = Mid(updateLogEntry.ToString(), 1, Len(updateLogEntry.ToString()) - 2)
            Else
                curAttributeArr(0) = updateLogEntry.ToString()
            End If

            curAttributeArr(1) = finalLogState
            ' sequenceID was advanced once per line written and goes back to ImportData as the
            ' base for the next line.
            curAttributeArr(2) = sequenceID
            UpdateObject = curAttributeArr
        End Try

    End Function


    Public Shared Function CreateObject(ByVal rDN As String, ByVal parentPath As String, ByVal mandatoryAttributes As Hashtable, ByVal objectClass As String, ByVal transactionID As String, ByVal sequenceID As String, ByVal curADixImportJobDef As ADixImportJobDef) As Array

        'VARIABLE DECLARATION

        Dim curErrorCode As String = "OK"
        Dim enableError As String = ""
        Dim updateLogEntry As New StringBuilder
        Dim curResult() As String
        Dim curDN As String
        Dim curGUIDPath As String = ""

        ' curDN only names the object in the log lines; binding uses the parent path and the
        ' relative name.
        curDN = "LDAP://" & rDN & "," & parentPath

        Try
            Using parentDirectoryEntry As New DirectoryEntry("LDAP://" & parentPath, Nothing, Nothing, AuthenticationTypes.Secure)
                ' Children.Add prepares the entry locally, and nothing reaches the directory until
                ' CommitChanges, so every mandatory value added in the loop travels with the
                ' creation request.
                Using updDirectoryEntry As DirectoryEntry = parentDirectoryEntry.Children.Add(rDN, objectClass)
                    For Each curMandatoryAttribute As String In mandatoryAttributes.Keys
                        ' ADIXMAN is a placeholder name and is never sent to the directory.
                        If curMandatoryAttribute.ToUpper() <> "ADIXMAN" Then
                            updDirectoryEntry.Properties(curMandatoryAttribute).Add(mandatoryAttributes.Item(curMandatoryAttribute))
                            sequenceID += 1
                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & curMandatoryAttribute & " [" & ADix.EscapeDoubleQuote(CStr(mandatoryAttributes.Item(curMandatoryAttribute))) & "]""," & curErrorCode & ",Mandatory attribute successfully added."))
                        End If
                    Next

                    ' The single commit creates the object with all its mandatory values; a
                    ' refusal by the directory ends in the Catch below with state Error and an
                    ' empty GUID path.
                    updDirectoryEntry.CommitChanges()
                    sequenceID += 1
                    updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & ADix.EscapeDoubleQuote(curDN) & """," & curErrorCode & ",Mandatory attributes successfully committed. Create object was successful."))

                    ' objectGUID is read after the commit; the GUID path lets ImportData keep
                    ' addressing the object even if a later column renames it.
                    curGUIDPath = ADix.CTypeObjectGUID2String(updDirectoryEntry.Properties("objectGUID")(0))

                    curGUIDPath = "LDAP://<GUID=" & curGUIDPath & ">"

                    ' Only user, computer and inetOrgPerson objects are enabled, and only when the
                    ' job asks for it; objects of other classes are left as created.
                    If curADixImportJobDef.EnabNewAcc AndAlso (objectClass.ToUpper() = "USER" Or objectClass.ToUpper() = "COMPUTER" Or objectClass.ToUpper = "INETORGPERSON") Then
                        'ENABLES THE NEWLY CREATED USER OR COMPUTER

                        Try
                            Dim curPropertyInterface As ActiveDs.IADs = CType(updDirectoryEntry.NativeObject, ActiveDs.IADs)

                            ' AccountDisabled is set late-bound through CObj and written at once
                            ' by SetInfo.
                            CObj(curPropertyInterface).AccountDisabled = False
                            curPropertyInterface.SetInfo()
                            sequenceID += 1
                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & ADix.EscapeDoubleQuote(curDN) & """," & curErrorCode & ",Account successfully enabled."))
                        Catch e As Exception
                            If e.InnerException Is Nothing Then
                                enableError = "Account could not be enabled: " & Regex.Replace(Err.Description, """", "")
                            Else
                                enableError = "Account could not be enabled: " & Regex.Replace(e.InnerException.ToString(), """", "")
                            End If

                            ' A failed enable downgrades the result to Warning; the object stays
                            ' created and its GUID path is still returned.
                            curErrorCode = "Warning"
                            sequenceID += 1
                            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & ADix.EscapeDoubleQuote(curDN) & """," & curErrorCode & "," & Regex.Replace("""" & enableError & """", "\r|\n", "")))
                        End Try
                    End If
                End Using
            End Using

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
            ' Creation failures use the object-level layout, with the path in the object columns
            ' and three empty attribute columns, unlike the attribute-level lines above.
            curErrorCode = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",""" & ADix.EscapeDoubleQuote(curDN) & """,Error," & Regex.Replace("""Error while committing changes: " & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "") & ",,,"))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
            curErrorCode = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",""" & ADix.EscapeDoubleQuote(curDN) & """,Error," & Regex.Replace("""Error while committing changes: " & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "") & ",,,"))
        Finally

            'REMOVES THE TRAILING LINE BREAK
            If Mid(updateLogEntry.ToString(), Len(updateLogEntry.ToString()) - 1, Len(updateLogEntry.ToString())) = vbCrLf Then
                curResult = {Mid(updateLogEntry.ToString(), 1, Len(updateLogEntry.ToString()) - 2), curErrorCode, sequenceID, curGUIDPath}
            Else
                curResult = {updateLogEntry.ToString(), curErrorCode, sequenceID, curGUIDPath}
            End If
            CreateObject = curResult

        End Try

    End Function

    ''' <summary>
    ''' Deletes the object at objectPath in the mode given by adixDel and returns {log text, state,
    ''' sequence number}. DELOBJ removes the single object through its parent's Children collection,
    ''' which the directory refuses for an object that still has children, while DELTREE removes the
    ''' object with everything below it. Any other mode deletes nothing and still logs OK with
    ''' 'Object state unknown', but ImportData passes only the two known modes.
    ''' </summary>
    Public Shared Function DeleteObject(ByVal objectPath As String, ByVal adixDel As String, ByVal transactionID As String, ByVal sequenceID As String) As Array

        Dim Result As String = "OK"
        Dim resultText As String = "Object state unknown"
        Dim curResult() As String
        Dim updateLogEntry As New StringBuilder

        Try

            Select Case adixDel
                Case "DELOBJ"
                    'DELETES THE OBJECT FROM THE DIRECTORY

                    Using updDirectoryEntry As New DirectoryEntry(objectPath, Nothing, Nothing, AuthenticationTypes.Secure)
                        ' The parent is bound separately from its own path because Children.Remove
                        ' has to be called on the container.
                        Using parentDirectoryEntry As New DirectoryEntry(updDirectoryEntry.Parent.Path, Nothing, Nothing, AuthenticationTypes.Secure)
                            parentDirectoryEntry.Children.Remove(updDirectoryEntry)
                        End Using
                    End Using
                    resultText = "Object successfully deleted."

                Case "DELTREE"
                    'DELETES THE TREE FROM THE DIRECTORY

                    Using updDirectoryEntry As New DirectoryEntry(objectPath, Nothing, Nothing, AuthenticationTypes.Secure)
                        updDirectoryEntry.DeleteTree()
                    End Using
                    resultText = "Object and child objects successfully deleted."

            End Select


            'WRITES THE LOG ENTRY

            sequenceID += 1
            ' The log line uses ADIXDEL as the attribute name and the deletion mode as its value,
            ' so a deletion shows up like an attribute step of the row.
            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""ADIXDEL [" & ADix.EscapeDoubleQuote(adixDel) & "]""," & Result & ",""" & resultText & """"))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
            Result = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""ADIXDEL [" & ADix.EscapeDoubleQuote(adixDel) & "]""," & Result & "," & Regex.Replace("""" & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "")))


        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
            Result = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""ADIXDEL [" & ADix.EscapeDoubleQuote(adixDel) & "]""," & Result & "," & Regex.Replace("""" & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "")))

        Finally

            'REMOVES THE TRAILING LINE BREAK

            If Mid(updateLogEntry.ToString(), Len(updateLogEntry.ToString()) - 1, Len(updateLogEntry.ToString())) = vbCrLf Then
                curResult = {Mid(updateLogEntry.ToString(), 1, Len(updateLogEntry.ToString()) - 2), Result, sequenceID}
            Else
                curResult = {updateLogEntry.ToString(), Result, sequenceID}
            End If

            DeleteObject = curResult

        End Try

    End Function

    Public Shared Function SetComputerPrimaryGroup(ByVal computerDN As String, ByVal primaryGroupDN As String, ByVal transactionID As String, ByVal sequenceID As String) As Array

        Dim Result As String = "OK"
        Dim resultText As String = "Primary group successfully set."
        Dim updateLogEntry As New StringBuilder
        Dim curResult() As String
        Dim attribMember As String = "Primary Group"

        Try

            ' we first add the computer as member of the primary group
            Using curDirectoryEntry As New DirectoryEntry()
                curDirectoryEntry.Path = "LDAP://" & primaryGroupDN
                curDirectoryEntry.Username = Nothing
                curDirectoryEntry.Password = Nothing
                curDirectoryEntry.AuthenticationType = AuthenticationTypes.Secure
                ' Added without reading the current member list first; the change is sent by the
                ' commit on the group.
                curDirectoryEntry.Properties("member").Add(computerDN)
                curDirectoryEntry.CommitChanges()
            End Using

            Using curDirectoryEntry As New DirectoryEntry()
                curDirectoryEntry.Path = "LDAP://" & computerDN
                curDirectoryEntry.Username = Nothing
                curDirectoryEntry.Password = Nothing
                curDirectoryEntry.AuthenticationType = AuthenticationTypes.Secure
                curDirectoryEntry.Properties("primaryGroupID").Value = "515"
                curDirectoryEntry.CommitChanges()

                ' now check the remaining group memberships - reset all except the target group
                curDirectoryEntry.RefreshCache(New String() {"memberOf"})
                ' are we actually a member of exactly one group ?
                If curDirectoryEntry.Properties("memberOf").Count = 1 Then
                    ' nothing to do if it is the target group
                    If curDirectoryEntry.Properties("memberOf").Value.ToString().ToUpper <> primaryGroupDN.ToUpper Then
                        Using updDirectoryEntry As New DirectoryEntry()
                            updDirectoryEntry.Path = "LDAP://" & CStr(curDirectoryEntry.Properties("memberOf").Value)
                            updDirectoryEntry.RefreshCache(New String() {"member"})
                            updDirectoryEntry.Properties("member").Remove(computerDN)
                            updDirectoryEntry.CommitChanges()
                        End Using
                    End If

                Else

                    ' With several groups, or none, the collection is enumerated directly; the
                    ' target group is kept by comparing DNs without regard to case.
                    For Each curMemberOf As String In curDirectoryEntry.Properties("memberOf")
                        If Not (curMemberOf.ToUpper = primaryGroupDN.ToUpper) Then
                            Using updDirectoryEntry As New DirectoryEntry()
                                updDirectoryEntry.Path = "LDAP://" & curMemberOf
                                updDirectoryEntry.RefreshCache(New String() {"member"})
                                updDirectoryEntry.Properties("member").Remove(computerDN)
                                updDirectoryEntry.CommitChanges()
                            End Using
                        End If
                    Next
                End If

            End Using

            sequenceID += 1
            updateLogEntry.AppendLine((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribMember & " [" & ADix.EscapeDoubleQuote(primaryGroupDN) & "]""," & Result & ",""" & resultText & """"))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
            Result = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribMember & " [" & ADix.EscapeDoubleQuote(primaryGroupDN) & "]""," & Result & "," & Regex.Replace("""" & Regex.Replace(Err.Description, """", "") & """", "\r|\n", "")))

        Catch e As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
            Result = "Error"
            sequenceID += 1
            updateLogEntry.Append((DateTime.Now.ToShortDateString() & " " & DateTime.Now.ToLongTimeString() & "," & transactionID & "," & sequenceID & ",,,,""" & attribMember & " [" & ADix.EscapeDoubleQuote(primaryGroupDN) & "]""," & Result & "," & Regex.Replace("""" & Regex.Replace(Err.Description & e.StackTrace, """", "") & """", "\r|\n", "")))

        Finally

            'REMOVES THE TRAILING LINE BREAK
            If Mid(updateLogEntry.ToString(), Len(updateLogEntry.ToString()) - 1, Len(updateLogEntry.ToString())) = vbCrLf Then
                curResult = {Mid(updateLogEntry.ToString(), 1, Len(updateLogEntry.ToString()) - 2), Result, sequenceID}
            Else
                curResult = {updateLogEntry.ToString(), Result, sequenceID}
            End If

            SetComputerPrimaryGroup = curResult

        End Try

    End Function


    Public Shared Function GetDNfromSAM(ByVal sAMAccountName As String) As String

        Dim retStr As String = ""

        Try
            Using rootDse As New DirectoryEntry()
                rootDse.AuthenticationType = AuthenticationTypes.Secure
                rootDse.Path = "LDAP://" & ADix.objADixADRootDSE.defaultNamingContext
                Using rootDseSearcher As New DirectorySearcher()
                    rootDseSearcher.SearchRoot = rootDse
                    rootDseSearcher.CacheResults = False
                    rootDseSearcher.Filter = "(&(objectClass=*)(sAMAccountName=" & EscapeLdapFilterValue(sAMAccountName) & "))"
                    rootDseSearcher.ReferralChasing = ReferralChasingOption.None
                    rootDseSearcher.SearchScope = SearchScope.Subtree
                    rootDseSearcher.PropertiesToLoad.AddRange(New String() {""})
                    Dim samSearchResult As SearchResult = rootDseSearcher.FindOne()
                    If Not samSearchResult Is Nothing Then
                        retStr = Mid(samSearchResult.Path, 8)
                    End If
                End Using
            End Using
        Catch ex As Exception
        Finally
            GetDNfromSAM = retStr
        End Try
    End Function

    ''' <summary>
    ''' Escapes the characters that have meaning in an LDAP search filter as a backslash plus two
    ''' hex digits. The backslash is replaced first so the backslashes introduced by the later
    ''' replacements are not escaped again; for example, 'a\b*' becomes 'a\5cb\2a'. Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Converts a GUID given as text into the 16 bytes stored in the directory. Any failure,
    ''' including Nothing or too few digits, throws a FormatException, which UpdateObject logs as
    ''' an error of the attribute.
    ''' </summary>
    Public Shared Function GetGUIDfromString(ByVal stringGUID As String) As Byte()

        ' curByteArr(15) declares 16 bytes, indexes 0 to 15; i indexes the bytes and j the 1-based
        ' position in the text, two digits per byte.
        Dim curByteArr(15) As Byte, i As Byte = 0, j As Byte = 1, k As Guid

        Try
            ' this is the dotnet4 recognized GUID format
            If (stringGUID.Contains("-")) Or (stringGUID.Contains("{")) Or (stringGUID.Contains("}")) Or _
               (stringGUID.Contains("(")) Or (stringGUID.Contains(")")) Then

                ' Text with dashes, braces or parentheses is parsed by Guid, and ToByteArray
                ' stores the first three groups in little-endian order, so
                ' '{00112233-4455-6677-8899-aabbccddeeff}' gives 33 22 11 00 55 44 77 66 88 99 AA
                ' BB CC DD EE FF.
                k = New Guid(stringGUID)
                curByteArr = k.ToByteArray()
            Else

                ' not encoded according to MSFT standards
                ' replace characters and white spaces
                stringGUID = stringGUID.Replace("0X", "")
                ' Bare hex is read in the given order with no reordering, so
                ' '00112233445566778899aabbccddeeff' gives 00 11 22 ... FF, unlike the dashed
                ' form; removing prefixes, backslashes and spaces first means '\00\11...' and
                ' '0x00 0x11 ...' are read the same way.
                stringGUID = stringGUID.Replace("\", "")
                stringGUID = stringGUID.Replace("0x", "")
                stringGUID = stringGUID.Replace(" ", "")

                ' now read string sequentially, two chars for each item
                Do
                    ' Reads exactly 32 hex digits, and any beyond are ignored. With 30 or fewer
                    ' digits Mid eventually returns an empty string, Convert.ToByte throws, and
                    ' the Catch throws the FormatException. With 31 digits the last byte comes
                    ' from a single digit.
                    curByteArr(i) = Convert.ToByte(Mid(stringGUID, j, 2), 16)
                    i += 1
                    j += 2
                Loop While j <= 32
            End If

        Catch ex As Exception
            ' Every failure is reported as this same FormatException; the assignment in Finally
            ' does not change that, because the thrown exception leaves the function.
            Throw New FormatException("The value is not a valid GUID.")
        Finally
            ' return result - the decoded array
            GetGUIDfromString = curByteArr
        End Try

    End Function

    ''' <summary>
    ''' Converts hex text into bytes in the given order after removing 0X/0x prefixes, backslashes
    ''' and spaces; e.g. '0x1A 0x2B' gives {&amp;H1A, &amp;H2B}. An odd number of digits or a
    ''' non-hex character throws a FormatException, which UpdateObject logs as an error of the
    ''' attribute.
    ''' </summary>
    Public Shared Function GetOctetStringfromString(ByVal str As String) As Byte()

        ' retByteArr starts with one element and is resized once the digit count is known to be
        ' even.
        Dim retByteArr(0) As Byte, n As Integer, i As Integer = 0

        Try

            str = str.Replace("0X", "")
            str = str.Replace("\", "")
            str = str.Replace("0x", "")
            str = str.Replace(" ", "")

            ' there needs to be an even pair of digits for each byte
            If str.Length Mod 2 = 0 Then

                ' Length / 2 is a floating-point division turned back into an integer bound; with
                ' an even length it is exact, so 8 digits give indexes 0 to 3. An empty string
                ' gives a bound of -1, which is a zero-length array, and the loop does not run.
                ReDim retByteArr((str.Length / 2) - 1)

                For n = 1 To str.Length Step 2
                    ' Mid is 1-based, so n = 1, 3, 5 and so on takes each digit pair; '\01\ff'
                    ' becomes '01ff' and then the bytes 0x01 and 0xFF.
                    retByteArr(i) = Convert.ToByte(Mid(str, n, 2), 16)
                    i += 1
                Next
            Else
                ' Odd digit counts go to the Catch like parsing errors, so every failure reaches
                ' the caller with the same FormatException message.
                Throw New FormatException()
            End If


        Catch ex As Exception
            Throw New FormatException("The value is not a valid octet string.")
        Finally
            ' return the decoded array
            GetOctetStringfromString = retByteArr
        End Try

    End Function

End Class
