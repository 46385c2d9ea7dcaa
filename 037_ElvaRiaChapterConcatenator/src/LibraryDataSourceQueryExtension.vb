Imports System.Runtime.CompilerServices
Imports ElvaRia.Data.Local
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.ElvaRiaVideo

''' <summary>
''' Queries over the library data source's RawData: child categories, records of a category and record counts.
''' </summary>
Module LibraryDataSourceQueryExtension

    ''' <summary>
    ''' The categories of categoryList whose parent is parentId.
    ''' </summary>
    <Extension()>
    Public Function GetChildCategories(ByVal datasource As ILibraryDataSource, ByVal categoryList As Dictionary(Of Integer, CvCategory), ByVal parentId As Integer) As List(Of CvCategory)
        Return (From row In datasource.RawData.CV_Categories
                Where row.ParentID = parentId AndAlso categoryList.ContainsKey(row.ID)
                Select categoryList(row.ID)).ToList()
    End Function

    ''' <summary>
    ''' The records of one object type directly in the category parentId.
    ''' </summary>
    <Extension()>
    Public Function GetRecordList(ByVal datasource As ILibraryDataSource, ByVal parentId As Integer, ByVal type As ClkPackage.ObjectType) As List(Of CvdbRecord)
        Dim rows = From row In datasource.RawData.CV_Videos
                   Where row.CategoryID = parentId AndAlso row.ObjectTypeID = CInt(type)
                   Select row
        Dim reader As New CvdbReaderFromDataSet() With {.BinaryDirPath = datasource.BinaryDirPath}
        reader.LoadLibraryContent(datasource.RawData)
        Return reader.GetRecordMainInfo(Of CvdbRecord)(rows)
    End Function

    ''' <summary>
    ''' How many records of one object type lie in the given categories.
    ''' </summary>
    <Extension()>
    Public Function GetRecordCount(ByVal datasource As ILibraryDataSource, ByVal categories As Dictionary(Of Integer, CvCategory), ByVal type As ClkPackage.ObjectType) As Integer
        Return datasource.RawData.CV_Videos.Where(Function(row) row.ObjectTypeID = CInt(type) AndAlso categories.ContainsKey(row.CategoryID)).Count()
    End Function

End Module
