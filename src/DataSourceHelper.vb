' Turns an object given as a data source into something enumerable, so that several controls can
' share one resolution rule. A list source that does not hold a collection of lists yields its
' list directly. A list of lists yields one member's value, chosen by name or else the first
' member. Any other IEnumerable is returned as is, and Nothing or non-enumerable input returns
' Nothing.
Imports System.ComponentModel
Imports System.Web
''' <summary>
''' Very simple helper class to we can use the same DataSource logic
''' in several controls.
''' </summary>
Friend NotInheritable Class DataSourceHelper
    ''' <summary>
    ''' The constructor is private because the class holds only shared members.
    ''' </summary>
    Private Sub New()

    End Sub
    Friend Shared Function GetResolvedDataSource(ByVal dataSource As Object, ByVal dataMember As String) As IEnumerable
        If dataSource IsNot Nothing Then
            Dim ds As IListSource = TryCast(dataSource, IListSource)

            If ds IsNot Nothing Then
                Dim list As IList = ds.GetList()

                If Not ds.ContainsListCollection Then
                    Return list
                End If

                If list IsNot Nothing AndAlso TypeOf list Is ITypedList Then
                    Dim typedList As ITypedList = CType(list, ITypedList)
                    Dim pdc As PropertyDescriptorCollection = typedList.GetItemProperties(New PropertyDescriptor() {})

                    If pdc Is Nothing OrElse pdc.Count = 0 Then
                        Throw New HttpException("ListSource_Without_DataMembers")
                    Else
                        Dim pd As PropertyDescriptor = Nothing
                        If dataMember Is Nothing OrElse dataMember.Length = 0 Then
                            pd = pdc(0)
                        Else
                            ' Find is called with ignoreCase True, so a dataMember of "orders"
                            ' matches a member named "Orders".
                            pd = pdc.Find(dataMember, True)
                        End If
                        If pd IsNot Nothing Then
                            ' The member's value is read from the first entry of the list.
                            Dim v As Object = pd.GetValue(list(0))
                            If v IsNot Nothing AndAlso TypeOf v Is IEnumerable Then
                                Return CType(v, IEnumerable)
                            End If
                        End If
                        Throw New HttpException("ListSource_Missing_DataMember: " & dataMember)
                    End If
                End If
            End If
            If TypeOf dataSource Is IEnumerable Then
                Return CType(dataSource, IEnumerable)
            End If
        End If
        Return Nothing
    End Function
End Class
