' Gathers element properties from the DOX data store for the plan objects of a publish session and
' hands them to the session's sink. GetAllData builds a list of IDs from the session's IDs and
' from RKVID prefixes. It reads assigned-element rows in one pass and per-HID element rows in a
' second pass, and merges both into the caller's dictionary, keyed by element ID and then by
' property name. PublishAllData pushes such a dictionary to the sink and then sends one publish
' notice. The interface's own publish and query entry points throw, so the class is driven through
' these two public methods.
Imports TORTERIO.LogHandler
Imports DOX.Framework.Core
Imports TORTERIO.Tools
Imports Secure.Interface
Imports System.Xml.Linq
Imports IO = System.IO

Public Class DOXDataProvider
    Implements IElementsDataProvider

    ''' <summary>
    ''' Sent as the second argument of the PublishInformation notice in PublishAllData.
    ''' </summary>
    Private Const DOXAddress As String = "DOX"
    Private Const DataCollectorAddress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    ''' <summary>
    ''' Notice address that PublishAllData sends after the data has been added to the sink.
    ''' </summary>
    Private Const PropertyColorAddress As String = "Eigenschaftenfärbung"

    ''' <summary>
    ''' Adds one sink entry per key with this provider as source, then sends one notice. An empty
    ''' dictionary returns -1 with neither step done. Exceptions are logged, not thrown, so a
    ''' failure part way leaves the earlier keys in the sink and sends no notice. Any other outcome
    ''' yields the Integer default 0.
    ''' </summary>
    Public Function PublishAllData(session As PropertyPublishSession, PValsByKey As Dictionary(Of String, Dictionary(Of String, PropertyValue))) As Integer
        Try
            If PValsByKey.Count = 0 Then
                Return -1
            Else
                For Each key In PValsByKey.Keys
                    session.Sink.AddData(Me, key, PValsByKey(key))
                Next
            End If
            session.Sink.PublishInformation(PropertyColorAddress, DOXAddress, Nothing, Nothing)


        Catch ex As Exception
            LogError(GetType(DOXDataProvider), "Fehler beim Publizieren der Eigenschaften!", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the same dictionary instance it receives, with entries added in place. Keys and
    ''' property names already present are never overwritten, so whichever caller or pass wrote
    ''' first wins. Because additions happen in place, a caught and logged exception still returns
    ''' whatever was merged up to that point.
    ''' </summary>
    Public Function GetAllData(session As PropertyPublishSession, PValsByKey As Dictionary(Of String, Dictionary(Of String, PropertyValue))) As Dictionary(Of String, Dictionary(Of String, PropertyValue))
        Try
            Dim gesIDs = session.GesIds.ToArray
            ' IDs are the first 10 characters of each RKVID among the elements returned for ID
            ' 207. RKVIDs shorter than 10 are skipped, so "ABCDEFGHIJ-01" contributes "ABCDEFGHIJ"
            ' and "ABC" contributes nothing.
            Dim planObjs = session.GetElementsByGewerkID(207).Where(Function(x) x.RKVID.Length >= 10).Select(Of String)(Function(x) x.RKVID.Substring(0, 10))
            ' Distinct removes repeated prefixes, but the session IDs appended to them below are
            ' not deduplicated against these.
            Dim rkvids As String() = planObjs.Distinct.ToArray
            If rkvids IsNot Nothing Then
                If gesIDs IsNot Nothing Then
                    Dim allIDs As New List(Of String)(gesIDs)
                    allIDs.AddRange(rkvids)
                    gesIDs = allIDs.ToArray
                Else
                    gesIDs = rkvids
                End If
            End If
            ' When neither source yields an ID, fall back to the same 10-character prefixes taken
            ' over every element in the session.
            If gesIDs Is Nothing OrElse gesIDs.Length = 0 Then
                Dim elementsWithIDs As New List(Of String)
                For Each element As PlanObject In session.GetAllElements()
                    If element.RKVID <> String.Empty AndAlso element.RKVID.Length >= 10 Then
                        elementsWithIDs.Add(element.RKVID.Substring(0, 10))
                    End If
                Next
                gesIDs = elementsWithIDs.ToArray
            End If
            If gesIDs IsNot Nothing AndAlso gesIDs.Length > 0 Then
                ' One query returns the assigned-element rows for all collected IDs. The
                ' categories map is keyed by "HID__TYPE_UID" and can override a field's own
                ' category below.
                Dim ds = DOX.Framework.Core.DataElements.SelectAssignedElementsData(session.DS, session.Appspace, gesIDs, True)
                Dim elementTypeCategories As Dictionary(Of String, String) = DOX.Framework.Core.DataTypes.GetCategoryPerElement(session.DS, session.Appspace)
                ' Without tables this pass adds nothing; the per-HID pass below still runs.
                If ds Is Nothing OrElse ds.Tables.Count = 0 Then
                    ds = New DataSet()
                End If
                ' Collects this pass's results separately so they can be merged into PValsByKey
                ' afterwards without replacing existing entries.
                Dim ElementProperties As New Dictionary(Of String, Dictionary(Of String, PropertyValue))
                For Each table As DataTable In ds.Tables
                    For Each row As DataRow In table.Rows
                        ' A row is used only when its STATE column equals 10, its TYPE_UID names
                        ' an object type known to the appspace, and the security provider reports
                        ' its HID as assigned. Other rows are skipped silently.
                        If row("STATE") = 10 AndAlso session.Appspace.ObjectTypes.ContainsKey(row("TYPE_UID")) AndAlso session.Appspace.SecurityProvider.IsHidAssigned(row("HID").ToString) Then
                            Dim ot = session.Appspace.ObjectTypes(row("TYPE_UID"))
                            ' Rebuilt for every row. Keys are lower-cased field names in the
                            ' aggregation branch and "typeid_fieldname" in the property branch, so
                            ' a field listed twice is taken once.
                            Dim colldefs As New Dictionary(Of String, ObjectTypeFieldDefinition)
                            ' Object types with aggregations contribute only their aggregation
                            ' fields, because the Continue For at the end of this branch skips the
                            ' property handling for the row.
                            If ot.HasAggregations Then
                                For Each Field As ObjectTypeFieldDefinition In ot.Fields.Values
                                    If Field.IsAggreation Then
                                        If colldefs.ContainsKey(Field.Name.ToLower) = False Then
                                            colldefs.Add(Field.Name.ToLower, Field)
                                        End If
                                    End If
                                Next
                                ' Properties are grouped under the row's ASSIGNED_RKVID, the same
                                ' ID that keys the final merge.
                                Dim AssignedRkvid As String = CType(row("ASSIGNED_RKVID"), String)
                                If ElementProperties.ContainsKey(AssignedRkvid) = False Then
                                    ElementProperties.Add(AssignedRkvid, New Dictionary(Of String, PropertyValue))
                                End If
                                Dim Elementrow As Dictionary(Of String, PropertyValue) = ElementProperties(AssignedRkvid)
                                For Each field In colldefs.Values.OrderBy(Function(tField) tField.DisplayName).ToList
                                    ' The name is the table name plus the field's cell value. A
                                    ' clash gets X appended until the name is free, so a second
                                    ' "T_5" becomes "T_5X" and a third "T_5XX".
                                    Dim uniqueName As String =
                                        ot.TableName & "_" & row(field.Name)
                                    'EINDEUTIGERNAMEN
                                    While Elementrow.ContainsKey(uniqueName)
                                        uniqueName += "X"
                                    End While

                                    ' The value comes from the companion "<field>_Value" column
                                    ' and the display name from the field's own cell, with the
                                    ' category suffixed by the row's ASGTYPE_NAME.
                                    Dim pval As New PropertyValue(
                                        uniqueName,
                                        row(field.Name & "_Value").ToString,
                                        row(field.Name).ToString,
                                        field.Category & " - " & row("ASGTYPE_NAME").ToString,
                                        "",
                                        field.Type)


                                    Elementrow.Add(pval.Name, pval)
                                Next
                                Continue For
                            End If
                            If ot.HasFields Then
                                For Each Field As ObjectTypeFieldDefinition In ot.Fields.Values
                                    Dim name = ot.TypeId.ToString.ToLower & "_" & Field.Name.ToLower
                                    If Field.IsProperty Then
                                        If colldefs.ContainsKey(name) = False Then
                                            colldefs.Add(name, Field)
                                        End If
                                    End If

                                Next
                            End If
                            Dim AssignedRkvid_prop As String = CType(row("ASSIGNED_RKVID"), String)
                            If ElementProperties.ContainsKey(AssignedRkvid_prop) = False Then
                                ElementProperties.Add(AssignedRkvid_prop, New Dictionary(Of String, PropertyValue))
                            End If

                            Dim Elementrow_prop As Dictionary(Of String, PropertyValue) = ElementProperties(AssignedRkvid_prop)
                            ' Stays Nothing when no category is mapped. VB compares Nothing equal
                            ' to String.Empty, so the categoryOut step below then falls back to
                            ' the field's own category.
                            Dim category As String = Nothing
                            Dim hidType = row("HID").ToString & "__" & row("TYPE_UID").ToString
                            If elementTypeCategories IsNot Nothing AndAlso elementTypeCategories.ContainsKey(hidType) Then
                                category = elementTypeCategories(hidType)
                            End If
                            For Each field In colldefs.Values.OrderBy(Function(tField) tField.DisplayName).ToList
                                ' Fields whose column the query did not return are skipped instead
                                ' of failing on the lookup.
                                If Not row.Table.Columns.Contains(field.Name) Then
                                    Continue For
                                End If
                                Dim categoryOut = If(category <> String.Empty, category, field.Category) & " - " & row("ASGTYPE_NAME").ToString
                                ' The key joins category, assignment type, table and field:
                                ' category "A", ASGTYPE_NAME "W", table "T" and field "NAME" give
                                ' "A - W_W__T_NAME". The same field from several rows of one
                                ' element therefore lands under one key.
                                Dim uniqueName As String = categoryOut & "_" & row("ASGTYPE_NAME").ToString & "__" & ot.TableName & "_" & field.Name
                                ' For the NAME field of a type that has a name expression, the
                                ' NAME_EXPR column replaces the raw name.
                                Dim value As String = If(field.Name = "NAME" AndAlso ot.NameExpression <> String.Empty, row("NAME_EXPR").ToString, row(field.Name).ToString)
                                Dim displayName As String = If(field.DisplayName = String.Empty, field.Name, field.DisplayName)
                                ' Empty values are dropped. A repeated key appends to the existing
                                ' value, so "a" then "b" become "a, b", and the first append
                                ' attaches a converter that splits on the same ", " separator.
                                If value <> String.Empty Then
                                    If Elementrow_prop.ContainsKey(uniqueName) Then
                                        Elementrow_prop(uniqueName).Value &= ", " & value
                                        If Elementrow_prop(uniqueName).Converter Is Nothing Then
                                            Elementrow_prop(uniqueName).Converter = New TypeConverters.ExpandableStringToArrayConverter(", ")
                                        End If
                                    Else
                                        Dim pval As New PropertyValue(uniqueName, value, displayName, categoryOut, "", field.Type)
                                        Elementrow_prop.Add(pval.Name, pval)
                                    End If
                                End If
                            Next
                        End If
                    Next
                Next
                ' Existing keys and property names in PValsByKey are kept; only new elements and
                ' new property names are added.
                For Each elID As String In ElementProperties.Keys
                    If PValsByKey.ContainsKey(elID) = False Then
                        PValsByKey.Add(elID, ElementProperties(elID))
                    Else
                        For Each pvalName In ElementProperties(elID).Keys
                            If PValsByKey(elID).ContainsKey(pvalName) = False Then
                                PValsByKey(elID).Add(pvalName, ElementProperties(elID)(pvalName))
                            End If
                        Next
                    End If
                Next
            End If

            ' Second pass, run whether or not the first found any IDs: each element with an HID is
            ' loaded on its own and its property fields are read in SortOrder.
            For Each plobj As PlanObject In session.GetAllElements()
                If plobj.HID <> String.Empty Then
                    Dim dbProps As New Dictionary(Of String, PropertyValue)
                    Dim pidx = DOX.Framework.Core.DataElements.SelectElement(session.DS, New DOX.Framework.Core.HID(plobj.HID), "")
                    ' Elements that cannot be found, or whose type the appspace does not know, are
                    ' skipped.
                    If pidx IsNot Nothing AndAlso session.Appspace.ObjectTypes.ContainsKey(pidx.TypeId) Then
                        Dim elementRow = DataElements.SelectFullElement(session.DS, session.Appspace, pidx)
                        Dim colldefs = From field In session.Appspace.ObjectTypes(pidx.TypeId).Fields.Values
                                       Select field
                                       Where field.IsProperty
                                       Order By field.SortOrder
                        For Each field In colldefs
                            If Not elementRow.Table.Columns.Contains(field.Name) Then
                                Continue For
                            End If
                            Dim value As String = elementRow(field.Name).ToString
                            If value Is Nothing Then
                                value = ""
                            End If
                            If value <> String.Empty Then
                                ' Names are prefixed with DOX_ and typed as strings regardless of
                                ' the field's type.
                                Dim tmpPval As New PropertyValue("DOX_" & field.Name, value, field.DisplayName, field.Category, "", "System.String")
                                dbProps.Add(tmpPval.Name, tmpPval)
                            End If
                        Next
                        ' Keyed by the element's RKVID as is, or by its Name when the RKVID is
                        ' empty. As in the first pass, property names already present win over
                        ' these.
                        If PValsByKey.ContainsKey(If(plobj.RKVID <> String.Empty, plobj.RKVID, CStr(plobj.Name))) = False Then
                            PValsByKey.Add(If(plobj.RKVID <> String.Empty, plobj.RKVID, CStr(plobj.Name)), dbProps)
                        Else
                            For Each pvalName In dbProps.Keys
                                If PValsByKey(If(plobj.RKVID <> String.Empty, plobj.RKVID, CStr(plobj.Name))).ContainsKey(pvalName) = False Then
                                    PValsByKey(If(plobj.RKVID <> String.Empty, plobj.RKVID, CStr(plobj.Name))).Add(pvalName, dbProps(pvalName))
                                End If
                            Next
                        End If

                    End If
                End If
            Next
        Catch ex As Exception
            LogError(GetType(DOXDataProvider), "Fehler beim Publizieren der Eigenschaften!", ex)
        End Try
        Return PValsByKey
    End Function

    ''' <summary>
    ''' Always throws, and the single-argument PublishData delegates here, so both throw. This class
    ''' is driven through GetAllData and PublishAllData instead.
    ''' </summary>
    Public Function PublishAll(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishAll
        Throw New System.InvalidOperationException("Eigenschaftenexport des Einzelproviders wird nicht unterstützt.")
    End Function

    Public ReadOnly Property Name As String = "DOXDataProvider" Implements IElementsDataProvider.Name
    Public ReadOnly Property ProvidedName As String = String.Empty Implements IElementsDataProvider.ProvidedName
    Public ReadOnly Property ProvidedName2 As String = String.Empty Implements IElementsDataProvider.ProvidedName2
    Public ReadOnly Property ProvidedName3 As String = String.Empty Implements IElementsDataProvider.ProvidedName3

    Public Function PublishData(session As PropertyPublishSession) As Integer Implements IElementsDataProvider.PublishData
        Return PublishAll(session)
    End Function

    Public Function PublishData(session As PropertyPublishSession, data As System.Collections.IList) As Integer Implements IElementsDataProvider.PublishData
        Throw New NotImplementedException
    End Function

    Public Function QueryData(session As PropertyPublishSession) As Object Implements IElementsDataProvider.QueryData
        Throw New NotImplementedException
    End Function
    ''' <summary>
    ''' Capability flags; of these, only publishing by document is reported as supported.
    ''' </summary>
    Public ReadOnly Property SupportsPublishDataByData As Boolean = False Implements IElementsDataProvider.SupportsPublishDataByData
    Public ReadOnly Property SupportsPublishDataByDoc As Boolean = True Implements IElementsDataProvider.SupportsPublishDataByDoc
    Public ReadOnly Property SupportsPulishAll As Boolean = False Implements IElementsDataProvider.SupportsPulishAll
    Public ReadOnly Property SupportsQuery As Boolean = False Implements IElementsDataProvider.SupportsQuery
    Public ReadOnly Property SupportsPulishAllProjectID As Boolean = False Implements IElementsDataProvider.SupportsPulishAllProjectID
End Class
