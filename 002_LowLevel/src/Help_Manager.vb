''' <summary>
''' Edits and persists a Help_Data set. Each page object is a Help_Structure row keyed by a fresh
''' GUID in ObjectID. AddText also adds one Help_Text row and AddGrid several Help_Grid rows with
''' that same ObjectID, and DeleteStructureRow removes the rows with that ID from every table. New
''' objects are placed after the page's highest Order through getMaxOrder.
''' </summary>
Public Class Help_Manager

    ''' <summary>
    ''' Aggiunge un testo nella pagina pageName
    ''' </summary>
    Public Sub AddText(ByRef ds As Help_Data,
                       ByVal pageName As String,
                       ByVal style As Enum_Help_Text_Style,
                       ByVal LangCode As String,
                       ByVal LangFileID As Enum_Help_LangFileID)

        ' The same GUID goes on the text row and the structure row, and getHelp_Text_row and
        ' DeleteStructureRow use it to find the text again.
        Dim objectID As String = Guid.NewGuid.ToString
        Dim r As Help_Structure_Row
        Dim rt As Help_Text_Row

        rt = ds.Help_Text.NewRow
        rt.ObjectID = objectID
        rt.LangCode = LangCode
        rt.LangFileID = LangFileID
        rt.Style = style
        ds.Help_Text.AddHelp_Text(rt)

        r = ds.Help_Structure.NewRow
        r.PageName = pageName
        ' Appends after the page's current last object: with Orders 1 and 2 already present, the
        ' new row gets 3.
        r.Order = getMaxOrder(ds.Help_Structure, pageName) + 1
        r.ObjectType = Enum_Help_ObjectType.Text
        r.ObjectType_txt = r.ObjectType.ToString()
        r.ObjectID = objectID
        ds.Help_Structure.AddHelp_Structure(r)

    End Sub

    Public Sub AddGrid(ByRef ds As Help_Data, _
                       ByVal pageName As String, _
                       ByVal dtGR As Help_Grid_Input_Table, _
                       Optional ByVal orderForModify As Integer = -999)

        Dim objectID As String = Guid.NewGuid.ToString
        Dim rs As Help_Structure_Row
        Dim rgi As Help_Grid_Input_Row
        Dim rg As Help_Grid_Row
        Dim order As Integer

        rs = ds.Help_Structure.NewRow
        rs.PageName = pageName
        ' -999 means no position was given, so the grid is appended. Any other value is used as
        ' the Order as given, and no other row is renumbered.
        If orderForModify <> -999 Then
            rs.Order = orderForModify
        Else
            rs.Order = getMaxOrder(ds.Help_Structure, pageName) + 1
        End If        
        rs.ObjectType = Enum_Help_ObjectType.Grid
        rs.ObjectType_txt = rs.ObjectType.ToString()
        rs.ObjectID = objectID
        ds.Help_Structure.AddHelp_Structure(rs)

        order = 0
        
        ' Only rows passing RowValid are copied, numbered without gaps: input rows that are valid,
        ' invalid and valid get Orders 1 and 2.
        For Each rgi In dtGR.Rows
            If rgi.RowValid Then
                order += 1
                rg = ds.Help_Grid.NewRow
                rg.ObjectID = objectID
                rg.Order = order
                rg.Row_Type = rgi.Row_Type
                rg.Label_LangCode = rgi.Label_LangCode
                rg.Label_LangFileID = rgi.Label_LangFileID
                rg.Desc_LangCode = rgi.Desc_LangCode
                rg.Desc_LangFileID = rgi.Desc_LangFileID
                ds.Help_Grid.AddHelp_Grid(rg)
            End If            
        Next

    End Sub

    Public Sub AddStandard(ByRef ds As Help_Data, _
                           ByVal pageName As String, _
                           ByVal ObjType As Enum_Help_ObjectType)

        ' Adds only a structure row, so no text or grid row carries this ObjectID.
        Dim objectID As String = Guid.NewGuid.ToString
        Dim r As Help_Structure_Row

        r = ds.Help_Structure.NewRow
        r.PageName = pageName
        r.Order = getMaxOrder(ds.Help_Structure, pageName) + 1
        r.ObjectType = ObjType
        r.ObjectType_txt = r.ObjectType.ToString()
        r.ObjectID = objectID
        ds.Help_Structure.AddHelp_Structure(r)

    End Sub

    Public Sub DeleteStructureRow(ds As Help_Data, rd As Help_Structure_Row, Optional Riordina As Boolean = True)

        ' rd itself matches the ObjectID filter and is deleted in the loop, so its ID and page are
        ' read here first.
        Dim objectID As String = rd.ObjectID
        Dim pageName As String = rd.PageName

        Dim dt As DataTable
        Dim rs As DataRow()
        Dim rh As Help_Structure_Row()
        Dim i As Integer

        ' Every table of the set is filtered on ObjectID, so the structure row and its text or
        ' grid rows are all deleted. Each table searched must have an ObjectID column.
        For Each dt In ds.Tables
            rs = dt.Select("ObjectID=" & ut.Apici(objectID))
            For i = 0 To rs.Length - 1
                rs(i).Delete()
            Next
        Next

        ' Select skips rows marked deleted, so the remaining rows are renumbered from 1 in their
        ' old Order. For example, a page with Orders 1, 2 and 3 that loses 2 ends as 1 and 2.
        If Riordina Then
            rh = ds.Help_Structure.Select("PageName=" & ut.Apici(pageName), "Order")
            For i = 0 To rh.Length - 1
                rh(i).Order = i + 1
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the first text row with this ObjectID, or Nothing when the object has none, as with
    ''' grids and AddStandard objects.
    ''' </summary>
    Public Function getHelp_Text_row(ds As Help_Data, objectID As String) As Help_Text_Row

        Dim aRowsR As Help_Text_Row()

        aRowsR = ds.Help_Text.Select("ObjectID=" & ut.Apici(objectID))

        If aRowsR.Length = 0 Then
            Return Nothing
        Else
            Return aRowsR(0)
        End If

    End Function

    Public Function getHelp_GridRows(ds As Help_Data, objectID As String) As Help_Grid_Row()

        Dim aRowsGR As Help_Grid_Row()

        aRowsGR = ds.Help_Grid.Select("ObjectID=" & ut.Apici(objectID), "Order")

        Return aRowsGR

    End Function

    Private Function getMaxOrder(dt As Help_Structure_Table, pageName As String) As Integer
        Dim val As Integer
        Try
            ' When the page has no rows, max returns DBNull. Its conversion to Integer throws and
            ' the catch gives 0, so the first object of a page gets Order 1.
            val = dt.Compute("max(order)", "pageName=" & ut.Apici(pageName))
        Catch ex As Exception
            val = 0
        End Try
        Return val
    End Function

#Region "Help DataSet"

    Public Sub SaveHelp(ByVal dsHelp As Help_Data, xmlFileName As String)


        ' WriteXml without a mode writes data only and no schema, so reading the file back depends
        ' on the tables Help_Data already defines.
        dsHelp.WriteXml(xmlFileName)

    End Sub

    Public Sub LoadHelp(ByRef dsHelp As Help_Data, xmlFileName As String)

        ' The set is emptied first, so a missing file leaves it empty rather than keeping the old
        ' rows.
        dsHelp.Pulisci()
        If My.Computer.FileSystem.FileExists(xmlFileName) Then
            dsHelp.ReadXml(xmlFileName)
        End If

    End Sub

    Public Sub CopyPage(ByRef ds As Help_Data, sourcePage As String, targetPage As String)

        Dim rt As Help_Structure_Row()
        Dim rs As Help_Structure_Row()
        Dim i As Integer
        Dim objectId As String
        Dim newGuid As Guid
        Dim r1 As Help_Structure_Row
        Dim r2 As Help_Structure_Row
        Dim aRG As Help_Grid_Row()
        Dim rg As Help_Grid_Row
        Dim rg2 As Help_Grid_Row
        Dim rt1 As Help_Text_Row
        Dim rt2 As Help_Text_Row

        rs = ds.Help_Structure.Select("PageName=" & ut.Apici(targetPage), "Order")
        For i = 0 To rs.Length - 1
            DeleteStructureRow(ds, rs(i))
        Next

        rt = ds.Help_Structure.Select("PageName=" & ut.Apici(sourcePage), "Order")
        For Each r1 In rt

            ' Each copied object gets its own new GUID, so its text or grid rows stay separate
            ' from the source's. Order, type and content are copied unchanged.
            newGuid = Guid.NewGuid
            objectId = newGuid.ToString

            r2 = ds.Help_Structure.NewRow
            r2.PageName = targetPage
            r2.Order = r1.Order
            r2.ObjectType = r1.ObjectType
            r2.ObjectType_txt = r1.ObjectType_txt
            r2.ObjectID = objectId
            ds.Help_Structure.AddHelp_Structure(r2)
            
            Select Case r1.ObjectType
                Case Enum_Help_ObjectType.Grid
                    aRG = getHelp_GridRows(ds, r1.ObjectID)
                    For Each rg In aRG
                        rg2 = ds.Help_Grid.NewRow
                        rg2.ObjectID = objectId
                        rg2.Order = rg.Order
                        rg2.Row_Type = rg.Row_Type
                        rg2.Label_LangCode = rg.Label_LangCode
                        rg2.Label_LangFileID = rg.Label_LangFileID
                        rg2.Desc_LangCode = rg.Desc_LangCode
                        rg2.Desc_LangFileID = rg.Desc_LangFileID
                        ds.Help_Grid.AddHelp_Grid(rg2)
                    Next

                ' Any non-grid type looks for a text row. When none exists, as with AddStandard
                ' objects, only the structure row is copied.
                Case Else
                    rt1 = getHelp_Text_row(ds, r1.ObjectID)
                    If rt1 IsNot Nothing Then
                        rt2 = ds.Help_Text.NewRow
                        rt2.ObjectID = objectId
                        rt2.LangCode = rt1.LangCode
                        rt2.LangFileID = rt1.LangFileID
                        rt2.Style = rt1.Style
                        ds.Help_Text.AddHelp_Text(rt2)
                    End If
            End Select
        Next

    End Sub

#End Region
End Class
