' Stand-in for WMI's System.Management (Mono's throws NotImplementedException): the WQL query
' "Select * from Win32_ComputerSystem" that CUtilites.GetNumberOfLogicalProcessors makes, answered
' from this machine.
Namespace System.Management

    ''' <summary>
    ''' A WQL "Select * from &lt;class&gt;" query; Get returns the instances of that class.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Private m_sClassName As String

        Public Sub New(ByVal queryString As String)
            m_sClassName = queryString.Substring(queryString.IndexOf(" from ", StringComparison.OrdinalIgnoreCase) + 6).Trim()
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim lstObjects As New List(Of ManagementBaseObject)
            If String.Equals(m_sClassName, "Win32_ComputerSystem", StringComparison.OrdinalIgnoreCase) Then
                ' This machine is the one computer system; its logical processors are those the runtime sees.
                Dim dictProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                dictProperties("NumberOfLogicalProcessors") = CUInt(Environment.ProcessorCount)
                lstObjects.Add(New ManagementBaseObject(dictProperties))
            End If
            Return New ManagementObjectCollection(lstObjects)
        End Function
    End Class

    ''' <summary>
    ''' The instances a query returned.
    ''' </summary>
    Public Class ManagementObjectCollection
        Implements IEnumerable
        Private m_lstObjects As List(Of ManagementBaseObject)

        Friend Sub New(ByVal lstObjects As List(Of ManagementBaseObject))
            m_lstObjects = lstObjects
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_lstObjects.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' One instance; its properties are read by name.
    ''' </summary>
    Public Class ManagementBaseObject
        Private m_dictProperties As Dictionary(Of String, Object)

        Friend Sub New(ByVal dictProperties As Dictionary(Of String, Object))
            m_dictProperties = dictProperties
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return m_dictProperties(propertyName)
            End Get
        End Property
    End Class

End Namespace
