' Builds three-column DataTables (ID, Field, FieldName) listing fields a user can pick from. The
' sources are a saved DevExpress layout XML file, the columns of a DataTable, the persistent
' properties of an XPO collection's class, or a fixed list. Rows are usually numbered from a
' running counter, and the raw name is turned into a display label with SplitCamelCase. Most
' builders sort the default view by that label. Layout entries are chosen by two-letter name
' prefixes; table and collection entries drop most names ending in ID and then get fixed extra
' fields appended.
Imports System.Windows.Forms
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class LayoutProcessor
    ''' <summary>
    ''' Names of six mapping fields that IgnoreAtapsField looks up with a case-sensitive
    ''' List.Contains. The constructor fills it, so it is ready before any public method runs, and
    ''' only the XPO overload of GetFieldList reads it.
    ''' </summary>
    Private ATAPSFields As List(Of String)
    Sub New()
        Call FillATAPSFieldList()
    End Sub

    Private Sub FillATAPSFieldList()
        ATAPSFields = New List(Of String)
        With ATAPSFields
            .Add("lang_at_home")
            .Add("lang_other")
            .Add("eng_level")
            .Add("aboriginal")
            .Add("torres_si")
            .Add("SLK")
        End With
    End Sub

    ''' <summary>
    ''' Reads a saved layout XML file and returns the LayoutControlItem entries that belong to the
    ''' given section. History and consultation entries are chosen by the first two letters of the
    ''' item's Name; client details entries by a ClientCustom name start. Any other section yields
    ''' an empty table. When Sorted is False the view keeps document order.
    ''' </summary>
    Public Function GetFieldListFromLayoutFile(section As ApplicationEnums.ClientDetailsSection, LayoutFileLocation As String, Optional Sorted As Boolean = True) As DataTable

        Dim _FieldList As New DataTable
        Dim ID As New DataColumn("ID", System.Type.GetType("System.Int32"))
        Dim Field As New DataColumn("Field", System.Type.GetType("System.String"))
        Dim FieldName As New DataColumn("FieldName", System.Type.GetType("System.String"))

        _FieldList.Columns.Add(ID)
        _FieldList.Columns.Add(Field)
        _FieldList.Columns.Add(FieldName)

        Dim docOriginalSidebar As New Xml.XmlDocument

        Try
            ' A missing or malformed file throws here and lands in the Catch, so the caller gets
            ' an empty table after the message box rather than an exception.
            docOriginalSidebar.Load(LayoutFileLocation)
            Dim lngCounter As Integer = 0
            ' Only direct children of the root's Items property are read; each child property is
            ' one serialized layout item.
            Dim xmlNodes As Xml.XmlNodeList = docOriginalSidebar.SelectNodes("XtraSerializer/property[@name = ""Items""]/property")
            For Each layoutItem As Xml.XmlNode In xmlNodes
                ' An item without a TypeName child makes SelectSingleNode return Nothing and
                ' throws, which ends the loop; rows added before it are still returned.
                If layoutItem.SelectSingleNode("property[@name = ""TypeName""]").InnerText = "LayoutControlItem" Then
                    Dim xmlnodeName As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Name""]")
                    Dim xmlnodeText As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Text""]")
                    ' Items whose Name equals their Text are left out here;
                    ' GetUnusedFieldListFromLayoutFile lists exactly those instead.
                    If (xmlnodeName.InnerText <> xmlnodeText.InnerText) Then
                        'Don't include the Spacing entries
                        Dim Prefix As String = Left(xmlnodeName.InnerText, 2)
                        ' Left returns the whole name when it is shorter than two characters, so a
                        ' one-letter name matches no prefix below.
                        Select Case section
                            Case ApplicationEnums.ClientDetailsSection.ClientHistory
                                ' For example, Name HTAllergies with Text KnownAllergies passes
                                ' and becomes a row with Field Known Allergies and FieldName
                                ' HTAllergies. A CT name is skipped here.
                                If Prefix <> "HT" AndAlso Prefix <> "HN" AndAlso Prefix <> "HB" AndAlso Prefix <> "HD" Then
                                    Continue For
                                End If
                                Dim dr As DataRow = _FieldList.NewRow()
                                dr(ID) = lngCounter
                                ' lngCounter only advances when a row is added, so IDs run 0, 1, 2
                                ' with no gaps however many items are skipped.
                                dr(Field) = SplitCamelCase(xmlnodeText.InnerText)
                                dr(FieldName) = xmlnodeName.InnerText
                                _FieldList.Rows.Add(dr)
                                lngCounter += 1
                            Case ApplicationEnums.ClientDetailsSection.Consultation
                                If Prefix <> "CT" AndAlso Prefix <> "CN" AndAlso Prefix <> "CB" Then
                                    Continue For
                                End If
                                Dim dr As DataRow = _FieldList.NewRow()
                                dr(ID) = lngCounter
                                dr(Field) = SplitCamelCase(xmlnodeText.InnerText)
                                dr(FieldName) = xmlnodeName.InnerText
                                _FieldList.Rows.Add(dr)
                                lngCounter += 1
                            ' Client details list only the custom fields. The XPO overload of
                            ' GetFieldList leaves out ClientCustom names in its first branch, so
                            ' these labels come from the layout file instead.
                            Case ApplicationEnums.ClientDetailsSection.ClientDetails
                                'Careful - allow them to find these, those that require Medicare here, and if the field is missing from the data table when they try to import the document will fail with error
                                If Left(xmlnodeName.InnerText, 12) = "ClientCustom" Then
                                    Dim dr As DataRow = _FieldList.NewRow()
                                    dr(ID) = lngCounter
                                    dr(Field) = SplitCamelCase(xmlnodeText.InnerText)
                                    dr(FieldName) = xmlnodeName.InnerText
                                    _FieldList.Rows.Add(dr)
                                    lngCounter += 1
                                Else
                                    Continue For
                                End If
                            ' Any other section value skips every item, leaving the table empty.
                            Case Else
                                Continue For
                        End Select

                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown; the partly filled table is still
            ' returned.
            MessageBox.Show(ex.Message, "GetFieldListFromLayoutFile")
        End Try
        ' Only the DefaultView is sorted; the Rows collection keeps insertion order, so code
        ' reading Rows directly sees document order.
        If Sorted Then _FieldList.DefaultView.Sort = "Field"
        Return _FieldList
    End Function

    ''' <summary>
    ''' Returns the HT and CT items whose Name equals their Text, the reverse of the Name and Text
    ''' test in GetFieldListFromLayoutFile, always sorted on the label. Errors are handled the same
    ''' way, with a message box and a partial table.
    ''' </summary>
    Public Function GetUnusedFieldListFromLayoutFile(LayoutFileLocation As String) As DataTable
        Dim _FieldList As New DataTable
        Dim ID As New DataColumn("ID", System.Type.GetType("System.Int32"))
        Dim Field As New DataColumn("Field", System.Type.GetType("System.String"))
        Dim FieldName As New DataColumn("FieldName", System.Type.GetType("System.String"))

        _FieldList.Columns.Add(ID)
        _FieldList.Columns.Add(Field)
        _FieldList.Columns.Add(FieldName)

        Dim docOriginalSidebar As New Xml.XmlDocument

        Try
            docOriginalSidebar.Load(LayoutFileLocation)
            Dim lngCounter As Integer = 0
            Dim xmlNodes As Xml.XmlNodeList = docOriginalSidebar.SelectNodes("XtraSerializer/property[@name = ""Items""]/property")
            For Each layoutItem As Xml.XmlNode In xmlNodes
                If layoutItem.SelectSingleNode("property[@name = ""TypeName""]").InnerText = "LayoutControlItem" Then
                    Dim xmlnodeName As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Name""]")
                    Dim xmlnodeText As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Text""]")
                    If (xmlnodeName.InnerText = xmlnodeText.InnerText) Then
                        Dim Prefix As String = Left(xmlnodeName.InnerText, 2)
                        ' HN, HB, HD, CN and CB items are never listed here, even when their Text
                        ' equals their Name.
                        If Prefix = "HT" OrElse Prefix = "CT" Then
                            Dim dr As DataRow = _FieldList.NewRow()
                            dr(ID) = lngCounter
                            dr(Field) = SplitCamelCase(xmlnodeText.InnerText)
                            dr(FieldName) = xmlnodeName.InnerText
                            _FieldList.Rows.Add(dr)
                            lngCounter += 1
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GetUnusedFieldListFromLayoutFile")
        End Try


        _FieldList.DefaultView.Sort = "Field"
        Return _FieldList
    End Function

    ''' <summary>
    ''' Lists a DataTable's columns as selectable fields, dropping key-like columns. It then appends
    ''' fixed names when the table is named Appointments or Client.
    ''' </summary>
    Public Function GetFieldList(dt As DataTable) As DataTable
        Dim _FieldList As New DataTable
        Dim ID As New DataColumn("ID", System.Type.GetType("System.Int32"))
        Dim Field As New DataColumn("Field", System.Type.GetType("System.String"))
        Dim FieldName As New DataColumn("FieldName", System.Type.GetType("System.String"))

        _FieldList.Columns.Add(ID)
        _FieldList.Columns.Add(Field)
        _FieldList.Columns.Add(FieldName)

        Dim lngCounter As Integer = 0
        ' A column is kept when its name does not end in ID or IsCurrentReferral; the ElseIf then
        ' also keeps names ending in ProviderID or MedicalObjectsID. So ReferringProviderID is
        ' kept, labelled Referring Provider I D, while ClientID is dropped. Right returns the
        ' whole name when it is shorter than the count.
        For Each dc As DataColumn In dt.Columns
            'Don't include the Object ID or IsCurrentReferral entries for any client otherwise those added as perhaps "Provider" will be omitted
            If Strings.Trim(Microsoft.VisualBasic.Right(dc.ColumnName, 2)) <> "ID" AndAlso
               Strings.Trim(Microsoft.VisualBasic.Right(dc.ColumnName, 17)) <> "IsCurrentReferral" Then
                Dim dr As DataRow = _FieldList.NewRow()
                dr(ID) = lngCounter
                dr(Field) = SplitCamelCase(dc.ColumnName)
                dr(FieldName) = dc.ColumnName
                _FieldList.Rows.Add(dr)
                lngCounter += 1
            ElseIf Strings.Trim(Microsoft.VisualBasic.Right(dc.ColumnName, 10)) = "ProviderID" OrElse
                   Strings.Trim(Microsoft.VisualBasic.Right(dc.ColumnName, 16)) = "MedicalObjectsID" Then
                Dim dr As DataRow = _FieldList.NewRow()
                dr(ID) = lngCounter
                dr(Field) = SplitCamelCase(dc.ColumnName)
                dr(FieldName) = dc.ColumnName
                _FieldList.Rows.Add(dr)
                lngCounter += 1
            End If
        Next
        ' The table name must match exactly. These extras skip SplitCamelCase, so their labels
        ' keep the spelling given here.
        If dt.TableName = "Appointments" Then
            Dim dr As DataRow = _FieldList.NewRow()
            dr(ID) = lngCounter
            dr(Field) = "AppointmentDayDate"
            dr(FieldName) = "AppointmentDayDate"
            _FieldList.Rows.Add(dr)
            lngCounter += 1
        End If
        ' The six Client extras continue the counter after the real columns. ClientID is only the
        ' label; the field it maps to is FriendlyClientID.
        If dt.TableName = "Client" Then
            Dim drGenderExpanded As DataRow = _FieldList.NewRow()
            drGenderExpanded(ID) = lngCounter
            drGenderExpanded(Field) = "Gender Expanded"
            drGenderExpanded(FieldName) = "GenderExpanded"
            _FieldList.Rows.Add(drGenderExpanded)
            lngCounter += 1
            Dim drFirstAppointment As DataRow = _FieldList.NewRow()
            drFirstAppointment(ID) = lngCounter
            drFirstAppointment(Field) = "FirstAppointmentDate"
            drFirstAppointment(FieldName) = "FirstAppointmentDate"
            _FieldList.Rows.Add(drFirstAppointment)
            lngCounter += 1
            Dim drNextAppointment As DataRow = _FieldList.NewRow()
            drNextAppointment(ID) = lngCounter
            drNextAppointment(Field) = "NextAppointmentDate"
            drNextAppointment(FieldName) = "NextAppointmentDate"
            _FieldList.Rows.Add(drNextAppointment)
            lngCounter += 1
            Dim drBenefitType As DataRow = _FieldList.NewRow()
            drBenefitType(ID) = lngCounter
            drBenefitType(Field) = "BenefitType"
            drBenefitType(FieldName) = "BenefitType"
            _FieldList.Rows.Add(drBenefitType)
            lngCounter += 1
            Dim drClientID As DataRow = _FieldList.NewRow()
            drClientID(ID) = lngCounter
            drClientID(Field) = "ClientID"
            drClientID(FieldName) = "FriendlyClientID"
            _FieldList.Rows.Add(drClientID)
            lngCounter += 1
            Dim drHealthFundMemberID As DataRow = _FieldList.NewRow()
            drHealthFundMemberID(ID) = lngCounter
            drHealthFundMemberID(Field) = "Health Fund Member ID"
            drHealthFundMemberID(FieldName) = "HealthFundMemberID"
            _FieldList.Rows.Add(drHealthFundMemberID)
            lngCounter += 1
        End If
        ' Sorting is on the label, so in the view the extras interleave alphabetically with the
        ' real columns.
        _FieldList.DefaultView.Sort = "Field"
        Return _FieldList
    End Function

    ''' <summary>
    ''' Returns a fixed list of five fields with IDs 0 to 4. No sort is set, so the view shows them
    ''' in the order added.
    ''' </summary>
    Public Function GetFieldListOfTables() As DataTable
        Dim _FieldList As New DataTable
        Dim ID As New DataColumn("ID", System.Type.GetType("System.Int32"))
        Dim Field As New DataColumn("Field", System.Type.GetType("System.String"))
        Dim FieldName As New DataColumn("FieldName", System.Type.GetType("System.String"))

        _FieldList.Columns.Add(ID)
        _FieldList.Columns.Add(Field)
        _FieldList.Columns.Add(FieldName)

        Dim drMedCondCurrent As DataRow = _FieldList.NewRow
        drMedCondCurrent(ID) = 0
        drMedCondCurrent(Field) = "Medical Conditions Current"
        drMedCondCurrent(FieldName) = "MedicalConditionsCurrent"
        _FieldList.Rows.Add(drMedCondCurrent)

        Dim drMedCondAll As DataRow = _FieldList.NewRow
        drMedCondAll(ID) = 1
        drMedCondAll(Field) = "Medical Conditions All"
        drMedCondAll(FieldName) = "MedicalConditionsAll"
        _FieldList.Rows.Add(drMedCondAll)

        Dim drMedCurr As DataRow = _FieldList.NewRow
        drMedCurr(ID) = 2
        drMedCurr(Field) = "Medications Current"
        drMedCurr(FieldName) = "MedicationsCurrent"
        _FieldList.Rows.Add(drMedCurr)

        Dim drMedAll As DataRow = _FieldList.NewRow
        drMedAll(ID) = 3
        drMedAll(Field) = "Medications All"
        drMedAll(FieldName) = "MedicationsAll"
        _FieldList.Rows.Add(drMedAll)

        Dim drSupp As DataRow = _FieldList.NewRow
        drSupp(ID) = 4
        drSupp(Field) = "Supplements"
        drSupp(FieldName) = "Supplements"
        _FieldList.Rows.Add(drSupp)

        Return _FieldList
    End Function

    ''' <summary>
    ''' Appends one row and advances the caller's counter through ByRef, so back-to-back calls get
    ''' consecutive IDs. The table returned is the same one passed in, so callers can ignore the
    ''' result.
    ''' </summary>
    Private Function AddRow(_FieldList As DataTable, col1 As DataColumn, col2 As DataColumn, col3 As DataColumn, Field As String, FieldName As String, ByRef i As Integer) As DataTable
        Dim dr As DataRow = _FieldList.NewRow()
        dr(col1) = i
        dr(col2) = Field
        dr(col3) = FieldName
        _FieldList.Rows.Add(dr)
        i += 1
        Return _FieldList
    End Function

    ''' <summary>
    ''' Puts a space before every capital letter and trims the result, so CamelCase becomes Camel
    ''' Case. Runs of capitals split letter by letter: HTAllergies becomes H T Allergies and SLK
    ''' becomes S L K. Lowercase letters and digits stay joined to the capital before them.
    ''' </summary>
    Public Function SplitCamelCase(input As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(input, "([A-Z])", " $1", System.Text.RegularExpressions.RegexOptions.Compiled).Trim()
    End Function

    ''' <summary>
    ''' Returns only CN-prefixed layout items whose Name and Text differ, using the same XML walk
    ''' and error handling as GetFieldListFromLayoutFile. It sets no sort, so the view keeps
    ''' document order.
    ''' </summary>
    Public Function GetNumericFieldListFromLayoutFile(LayoutFileLocation As String) As DataTable

        Dim _FieldList As New DataTable
        Dim ID As New DataColumn("ID", System.Type.GetType("System.Int32"))
        Dim Field As New DataColumn("Field", System.Type.GetType("System.String"))
        Dim FieldName As New DataColumn("FieldName", System.Type.GetType("System.String"))

        _FieldList.Columns.Add(ID)
        _FieldList.Columns.Add(Field)
        _FieldList.Columns.Add(FieldName)

        Dim docOriginalSidebar As New Xml.XmlDocument

        Try
            docOriginalSidebar.Load(LayoutFileLocation)
            Dim lngCounter As Integer = 0
            Dim xmlNodes As Xml.XmlNodeList = docOriginalSidebar.SelectNodes("XtraSerializer/property[@name = ""Items""]/property")
            For Each layoutItem As Xml.XmlNode In xmlNodes
                If layoutItem.SelectSingleNode("property[@name = ""TypeName""]").InnerText = "LayoutControlItem" Then
                    Dim xmlnodeName As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Name""]")
                    Dim xmlnodeText As Xml.XmlNode = layoutItem.SelectSingleNode("property[@name = ""Text""]")
                    If (xmlnodeName.InnerText <> xmlnodeText.InnerText) Then
                        'Don't include the Spacing entries
                        Dim Prefix As String = Left(xmlnodeName.InnerText, 2)
                        'Only add numeric fields
                        If Prefix = "CN" Then
                            Dim dr As DataRow = _FieldList.NewRow()
                            dr(ID) = lngCounter
                            dr(Field) = SplitCamelCase(xmlnodeText.InnerText)
                            dr(FieldName) = xmlnodeName.InnerText
                            _FieldList.Rows.Add(dr)
                            lngCounter += 1
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "GetNumericFieldListFromLayoutFile")
        End Try



        Return _FieldList
    End Function

    ''' <summary>
    ''' True when the mapping field is one of the six names in ATAPSFields; the match is exact and
    ''' case-sensitive.
    ''' </summary>
    Private Function IgnoreAtapsField(mappingField As String) As Boolean

        Return ATAPSFields.Contains(mappingField)

    End Function

    ''' <summary>
    ''' Lists the persistent properties of the collection's object class as fields. When dtExisting
    ''' is given, rows are appended to that same table, which is returned with its view re-sorted.
    ''' Its first three columns must be the ID, Field and FieldName columns, in that order.
    ''' </summary>
    Public Function GetFieldList(coll As XPCollection, dtExisting As DataTable) As DataTable
        Dim _FieldList As DataTable
        Dim lngCounter As Integer = 0
        Dim ID As DataColumn
        Dim Field As DataColumn
        Dim FieldName As DataColumn
        If IsNothing(dtExisting) Then
            _FieldList = New DataTable
            ID = New DataColumn("ID", System.Type.GetType("System.Int32"))
            Field = New DataColumn("Field", System.Type.GetType("System.String"))
            FieldName = New DataColumn("FieldName", System.Type.GetType("System.String"))

            _FieldList.Columns.Add(ID)
            _FieldList.Columns.Add(Field)
            _FieldList.Columns.Add(FieldName)
        Else
            _FieldList = dtExisting
            ID = _FieldList.Columns(0)
            Field = _FieldList.Columns(1)
            FieldName = _FieldList.Columns(2)
            ' Numbering continues from the existing row count, so a table already holding 10 rows
            ' gets 10 as its next ID.
            lngCounter = _FieldList.Rows.Count
        End If

        ' Each property is judged by its MappingField, the column name it maps to, not by its
        ' property name.
        For Each mi As DevExpress.Xpo.Metadata.XPMemberInfo In coll.ObjectClassInfo.PersistentProperties
            ' For any table other than Client this filter is skipped.
            If coll.GetObjectClassInfo.Table.Name = "Client" Then
                ' AndAlso binds tighter than OrElse, so this reads as (practice type not 12 and an
                ' ATAPS field) or one of the four listed fields. Gender, AppointmentQtyOnLoad,
                ' Locked and LockedDateTime are therefore always left out for Client. ATAPS fields
                ' appear only when the PracticeType setting equals 12. CInt needs that setting to
                ' convert to an integer, and this method has no Try around it.
                If Not (CInt(MPLicense.Config.GetRegistryValue("PracticeType")).Equals(12)) AndAlso IgnoreAtapsField(mi.MappingField) OrElse
                   (mi.MappingField = "Gender" Or mi.MappingField = "AppointmentQtyOnLoad" Or mi.MappingField = "Locked" Or mi.MappingField = "LockedDateTime") Then
                    Continue For
                End If
            End If
            'Don't include the Object ID or IsCurrentReferral entries for any client otherwise those added as perhaps "Provider" will be omitted
            If Strings.Trim(Microsoft.VisualBasic.Right(mi.MappingField, 2)) <> "ID" AndAlso
               Strings.Trim(Microsoft.VisualBasic.Right(mi.MappingField, 17)) <> "IsCurrentReferral" AndAlso
               Strings.Trim(Microsoft.VisualBasic.Left(mi.MappingField, 12)) <> "ClientCustom" Then
                ' Reached when the name does not end in ID or IsCurrentReferral and does not start
                ' with ClientCustom. The ElseIf below still keeps names ending in ProviderID or
                ' MedicalObjectsID, as in the DataTable overload.
                Dim dr As DataRow = _FieldList.NewRow()
                dr(ID) = lngCounter
                dr(Field) = SplitCamelCase(mi.MappingField)
                dr(FieldName) = mi.MappingField
                _FieldList.Rows.Add(dr)
                lngCounter += 1
            ElseIf Strings.Trim(Microsoft.VisualBasic.Right(mi.MappingField, 10)) = "ProviderID" OrElse
                   Strings.Trim(Microsoft.VisualBasic.Right(mi.MappingField, 16)) = "MedicalObjectsID" Then
                Dim dr As DataRow = _FieldList.NewRow()
                dr(ID) = lngCounter
                dr(Field) = SplitCamelCase(mi.MappingField)
                dr(FieldName) = mi.MappingField
                _FieldList.Rows.Add(dr)
                lngCounter += 1
            End If
        Next
        ' Appointments gets the same single extra field as in the DataTable overload.
        If coll.GetObjectClassInfo.Table.Name = "Appointments" Then
            Dim dr As DataRow = _FieldList.NewRow()
            dr(ID) = lngCounter
            dr(Field) = "AppointmentDayDate"
            dr(FieldName) = "AppointmentDayDate"
            _FieldList.Rows.Add(dr)
            lngCounter += 1
        End If
        ' Client gets twenty extra fields through AddRow, which moves lngCounter on each time. The
        ' first six match the DataTable overload's extras; the rest are offered only here.
        If coll.GetObjectClassInfo.Table.Name = "Client" Then
            AddRow(_FieldList, ID, Field, FieldName, "Gender Expanded", "GenderExpanded", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "FirstAppointmentDate", "FirstAppointmentDate", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "NextAppointmentDate", "NextAppointmentDate", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "BenefitType", "BenefitType", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "ClientID", "FriendlyClientID", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "Health Fund Member ID", "HealthFundMemberID", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "Client First Last Name", "ClientFirstLastName", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "Client Last First Name", "ClientLastFirstName", lngCounter)
            'These ones are added in UOWBP.vb from SQLView View_ClientAppointmentDetails
            'NB also need to add these fields in XcreatorFields.xml so the system knows they exist (based on above fields)
            AddRow(_FieldList, ID, Field, FieldName, "AppointmentsAttended", "AppointmentsAttended", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "AppointmentQty", "AppointmentQty", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "LastAppointmentDate", "LastAppointmentDate", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "ClientAge", "ClientAge", lngCounter)

            'Work phone and home phone
            AddRow(_FieldList, ID, Field, FieldName, "PhoneNumbers", "PhoneNumbers", lngCounter)
            AddRow(_FieldList, ID, Field, FieldName, "MobilePhoneNumbers", "MobilePhoneNumbers", lngCounter)
            'Billing Outstanding Balance
            AddRow(_FieldList, ID, Field, FieldName, "BalanceOwing", "BalanceOwing", lngCounter)
            'Ethnicity description
            AddRow(_FieldList, ID, Field, FieldName, "Ethnicity", "Ethnicity", lngCounter)
            'MaritalStatus description
            AddRow(_FieldList, ID, Field, FieldName, "Marital Status", "MaritalStatus", lngCounter)
            'Title - Mr, Ms, Dr, etc
            AddRow(_FieldList, ID, Field, FieldName, "Client Title", "ClientTitle", lngCounter)
            'Payment type
            AddRow(_FieldList, ID, Field, FieldName, "Preferred Payment Type", "PreferredPaymentType", lngCounter)
            'Occupation
            AddRow(_FieldList, ID, Field, FieldName, "Occupation", "Occupation", lngCounter)
        End If
        ' Setting Sort replaces any sort already on a passed-in table's view.
        _FieldList.DefaultView.Sort = "Field"
        Return _FieldList
    End Function


End Class
