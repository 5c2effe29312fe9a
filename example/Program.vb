''' <summary>
''' A caller of mclsKMF: registers the customer given as CD and name, reads it back and lists the
''' company's customers.
''' </summary>
Module Program

    ''' <summary>
    ''' The record must hold both KAISYA and CD before the read-back, because fnc顧客_get builds its
    ''' WHERE from those two fields.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim objKMF As New clsKMF.mclsKMF
        objKMF.mcnnMate.ConnectionString = If(Environment.GetEnvironmentVariable("KMF_CONNECTION"), "User Id=kmf;Password=kmf;Data Source=localhost:3306/kmf")
        objKMF.mcnnMate.Open()
        objKMF.mintKaisya = 1

        ' Leaves exactly one cleared record, so mudtKMF(0) exists for the With block.
        objKMF.sub顧客_Clear_All()
        With objKMF.mudtKMF(0)
            .mintKAISYA = objKMF.mintKaisya
            ' CLng throws on non-numeric text, and a missing argument throws before anything is
            ' written.
            .mlngCD = CLng(args(0))
            .mlngCCD = .mlngCD
            .mstrNM = args(1)
        End With
        ' OrElse runs the read-back only after a successful insert; either failure exits with code
        ' 1.
        If Not objKMF.fnc顧客_新規() OrElse Not objKMF.fnc顧客_get() Then Return 1
        With objKMF.mudtKMF(0)
            Console.WriteLine("registered: CD " & .mlngCD & " CCD " & .mlngCCD & " " & .mstrNM & " SETDATE " & .mintSETDATE)
        End With

        Dim dtbList As New DataTable
        ' Result ignored: on failure the table stays empty.
        objKMF.fncSQL_DataTable_Index_Get(dtbList)
        Console.WriteLine("customers of company " & objKMF.mintKaisya & ":")
        For Each dtrRow As DataRow In dtbList.Rows
            Console.WriteLine("  " & dtrRow("CD").ToString() & " " & dtrRow("NM").ToString())
        Next

        objKMF.mcnnMate.Close()
        Return 0
    End Function

End Module
