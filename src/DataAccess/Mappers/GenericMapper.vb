' Builds objects of one type from data reader rows by copying each column into the public property
' with the same name. The first call to Map works out, for each property, the ordinal of the
' matching column and keeps that list for every later call, so one instance assumes that every
' reader it sees has the same column layout. Each Map call then creates a fresh object and copies
' in the non-null columns from that list.
Imports System.Reflection
Imports System.Data

Namespace DataAccess.Mappers
    Public Class GenericMapper
        Implements IDataMapper


#Region "Properties"

#Region "Type to map to"

        Private m_DtoType As Type
        Property DtoType() As Type
            Get
                Return m_DtoType
            End Get
            Set(ByVal value As Type)
                m_DtoType = value
            End Set
        End Property

#End Region

#End Region

#Region "Variable for property/ordinal mappings"

        Private Class PropertyOrdinalMap
            Private m_Property As PropertyInfo
            Property [Property]() As PropertyInfo
                Get
                    Return m_Property
                End Get
                Set(ByVal value As PropertyInfo)
                    m_Property = value
                End Set
            End Property

            Private m_Ordinal As Integer
            Property Ordinal() As Integer
                Get
                    Return m_Ordinal
                End Get
                Set(ByVal value As Integer)
                    m_Ordinal = value
                End Set
            End Property
        End Class
        ''' <summary>
        ''' Built once per instance from the first reader, and holds only the properties that found
        ''' a matching column.
        ''' </summary>
        Private PropertyOrdinalMappings As List(Of PropertyOrdinalMap)
        Private _isInitialized As Boolean = False

#End Region

        Public Sub New(ByVal type As Type)
            DtoType = type
        End Sub

        Private Sub InitializeMapper(ByVal reader As IDataReader)
            PopulatePropertyOrdinalMappings(reader)
            _isInitialized = True
        End Sub

        Public Sub PopulatePropertyOrdinalMappings(ByVal reader As IDataReader)
            PropertyOrdinalMappings = New List(Of PropertyOrdinalMap)
            For Each p As PropertyInfo In DtoType.GetProperties
                Dim po As New PropertyOrdinalMap
                po.Property = p
                Try
                    ' GetOrdinal throws when no column has this name, so a property without a
                    ' column drops out of the list through the catch below.
                    po.Ordinal = reader.GetOrdinal(p.Name)
                    PropertyOrdinalMappings.Add(po)
                    'if column name matches property name, add it and its ordinal to lookup list
                Catch
                    'do nothing with current property, skip it
                End Try
            Next p
        End Sub

        Public Function Map(ByVal reader As IDataReader) As Object Implements IDataMapper.Map
            Dim dto As Object
            If Not _isInitialized Then
                InitializeMapper(reader)
            End If

            ' DtoType needs a public parameterless constructor; properties whose column is DBNull
            ' keep whatever value that constructor gave them.
            dto = Activator.CreateInstance(DtoType)

            For Each mapping As PropertyOrdinalMap In PropertyOrdinalMappings
                If Not reader.IsDBNull(mapping.Ordinal) Then
                    Try
                        mapping.Property.SetValue(dto, reader.GetValue(mapping.Ordinal), Nothing)
                    Catch ex As Exception
                        ' Wraps type-conversion or setter failures with the ordinal and the
                        ' property name, and keeps the original exception as the inner exception.
                        Throw New Exception("Error mapping ordinal " & mapping.Ordinal & " to property " & mapping.Property.Name & ".", ex)
                    End Try
                End If

            Next
            Return dto

        End Function
    End Class
End Namespace
