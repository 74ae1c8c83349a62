Imports RALNETEC.DataAccess

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Puts the rows a test needs into the database and reads back what a job wrote, through the
''' data-access stand-in on the default data source.
''' </summary>
Friend Module Db

    Friend Sub Run(ByVal ParamArray psSql() As String)
        For Each lsSql As String In psSql
            clsDataAccessFunctions.UpdateData(lsSql)
        Next
    End Sub

    Friend Function Value(ByVal psSql As String) As Object
        Return clsDataAccessFunctions.GetValue(psSql)
    End Function

    Friend Function Rows(ByVal psSql As String) As DataRowCollection
        Return clsDataAccessFunctions.GetData(psSql).Tables(0).Rows
    End Function

    ''' <summary>
    ''' A person with a designation, as the flows' sources and targets are.
    ''' </summary>
    Friend Sub AddPerson(ByVal piPersonId As Integer, ByVal psName As String, ByVal piDesignId As Integer, Optional ByVal piPostId As Integer = 0, Optional ByVal piSubClsId As Integer = 2)
        Run("INSERT INTO Designation (DesignationID, DesignationName) SELECT " & piDesignId & ", 'Designation " & piDesignId & "' WHERE NOT EXISTS (SELECT 1 FROM Designation WHERE DesignationID = " & piDesignId & ")",
            "INSERT INTO Person (PersonID, Name, DesignID, PostId, PersonSubClsID, Mobile) VALUES (" & piPersonId & ", '" & psName & "', " & piDesignId & ", " & piPostId & ", " & piSubClsId & ", '98" & piPersonId & "')")
    End Sub

End Module
