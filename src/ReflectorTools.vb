Imports System.Data
Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices

Public Class ReflectorTools
    ''' <summary>
    ''' Retrieve type information of a Reflector as a property or field
    ''' </summary>
    ''' <param name="pReflector">Reflector</param>
    ''' <returns>Type of pReflector</returns>
    Public Shared Function GetMemberValueType(ByRef pReflector As MemberInfo) As Type
        ' Only properties and fields are supported, and any other member kind throws.
        Select Case pReflector.MemberType
            Case MemberTypes.Property
                Return DirectCast(pReflector, PropertyInfo).PropertyType
            Case MemberTypes.Field
                Return DirectCast(pReflector, FieldInfo).FieldType
            Case Else
                Throw New Exception("ReflectorTools.GetReflectorType : Erreur lors de l'alimentation d'un Reflector : Le type '" & pReflector.MemberType.ToString & "' n'est pas géré")
        End Select
    End Function

    ''' <summary>
    ''' Retrieve the current value of a Reflector in an object
    ''' </summary>
    ''' <param name="pObject">Object containing the Reflector</param>
    ''' <param name="pReflector">Reflector</param>
    ''' <param name="pIdx">Optional : Indexes defining the property to set for an object with parameterized property</param>
    ''' <returns>Value of pReflector in pObject</returns>
    Public Shared Function GetValueInMemberObject(ByRef pObject As Object, ByRef pReflector As MemberInfo, Optional pIdx As String() = Nothing) As Object
        Try
            Select Case pReflector.MemberType
                Case MemberTypes.Property
                    ' pIdx holds the index arguments of an indexed property and is Nothing for an
                    ' ordinary one.
                    Return DirectCast(pReflector, PropertyInfo).GetValue(pObject, pIdx)
                Case MemberTypes.Field
                    Return DirectCast(pReflector, FieldInfo).GetValue(pObject)
                Case Else
                    Throw New Exception("ReflectorTools.GetValueInReflector : Erreur lors de la récupération de la valeur d'un Reflector : Le type '" & pReflector.MemberType.ToString & "' n'est pas géré")
            End Select
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Initiate a Reflector value for an object.
    ''' </summary>
    ''' <param name="pObject">Object containing the Reflector</param>
    ''' <param name="pReflector">Reflector (Property or Field)</param>
    ''' <param name="pVal">Value to set for the Member</param>
    ''' <param name="pIdx">Optional : Indexes defining the property to set for an object with parameterized property</param>
    Public Shared Sub SetValueInMember(ByRef pObject As Object, ByRef pReflector As MemberInfo, pVal As Object, Optional pIdx As String() = Nothing)
        Try
            Select Case pReflector.MemberType
                Case MemberTypes.Property
                    DirectCast(pReflector, PropertyInfo).SetValue(pObject, pVal, pIdx)
                Case MemberTypes.Field
                    DirectCast(pReflector, FieldInfo).SetValue(pObject, pVal)
                Case Else
                    Throw New Exception("ReflectorTools.SetValueInReflector : Erreur lors de l'alimentation d'un Reflector : Le type '" & pReflector.MemberType.ToString & "' n'est pas géré")

            End Select
        Catch ex As Exception
            If Not ex.InnerException Is Nothing Then
                Throw ex.InnerException
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Assign the value of a data row cell from a datarow of a dataset into a Member (Property or Field) of an object
    ''' </summary>
    ''' <param name="pObject">Object</param>
    ''' <param name="pReflectorMember">Member to set in pObject</param>
    ''' <param name="pDataRow">Datarow of a dataset containing a value to assign for pMeber</param>
    ''' <param name="pDataRowColumn">Name of the datarow column if not the same name of pMember</param>
    ''' <param name="pPropertyIdx">Optional : Indexes defining the property to set for an object with parameterized property</param>
    ''' <returns>True if the member is modified by the current call</returns>
    Public Shared Function SetValueInMemberFromDataRow(ByRef pObject As Object, ByRef pReflectorMember As MemberInfo, ByRef pDataRow As DataRow, Optional pDataRowColumn As String = "", Optional ByRef pPropertyIdx As String() = Nothing) As Boolean
        Dim pwModified As Boolean = False
        Dim col As String = pDataRowColumn

        ' An empty column name means the column has the same name as the member.
        If col = "" Then
            col = pReflectorMember.Name
        End If

        ' A column name that is not in the row throws here.
        Dim val As Object = pDataRow(col)
        Dim valOrig As Object = GetValueInMemberObject(pObject, pReflectorMember, pPropertyIdx)
        Dim valueType As Type = GetMemberValueType(pReflectorMember)
        If valueType.IsEnum AndAlso val IsNot DBNull.Value Then
            ' For enum members, the cell value is parsed with Enum.Parse before conversion.
            val = [Enum].Parse(valueType, val)
        End If
        ' DBNull never overwrites the member. Otherwise the value is set when the converted values
        ' differ, or when a string member gets an empty cell. For example, an Integer member
        ' holding 5 with a cell of "5" is left unchanged.
        If val IsNot DBNull.Value AndAlso
           (Convert.ChangeType(valOrig, valueType) <> Convert.ChangeType(val, valueType) _
           OrElse (valueType Is GetType(String) AndAlso val.ToString = "")
           ) Then
            Try
                SetValueInMember(pObject, pReflectorMember, Convert.ChangeType(val, valueType), pPropertyIdx)
                ' The old value is compared with what the member reads back after setting, so a
                ' setter that ignores its value yields False.
                pwModified = (Convert.ChangeType(valOrig, valueType) <> GetValueInMemberObject(pObject, pReflectorMember, pPropertyIdx))
            Catch ex As Exception
                ' Any failure is rewrapped, and only its message is kept.
                Throw New Exception("ReflectorTools.SetValueInMemberFromDataRow : Erreur lors de l'affectation d'une valeur : " & ex.Message)
            End Try
        End If
        Return pwModified
    End Function

    ''' <summary>
    ''' Return True if Tbe Member Is with patameteres (Esay to verify just With Properties, Not Fields)
    ''' </summary>
    ''' <param name="pReflectorMember">Member</param>
    ''' <returns>True if Reflector is a Parameterized Member</returns>
    Public Shared Function MemberWithParamaters(ByRef pReflectorMember As MemberInfo) As Boolean
        Select Case pReflectorMember.MemberType
            Case MemberTypes.Property
                ' A property is parameterized when it has index parameters. Fields never have any.
                Return DirectCast(pReflectorMember, PropertyInfo).GetIndexParameters.Length > 0
            Case MemberTypes.Field
                Return False
            Case Else
                Throw New Exception("ReflectorTools.MemberWithParamaters : Erreur lors de la détermination des paramètre d'un Reflector : Le type '" & pReflectorMember.MemberType.ToString & "' n'est pas géré")
        End Select
    End Function

    Public Shared Function GetMemberInfo(ByRef pObject As Object, pMemberName As String) As MemberInfo
        ' When pObject is itself a Type, members are looked up on that type rather than on
        ' System.RuntimeType.
        If pObject.GetType.Name = "RuntimeType" Then
            ' Only the first match is returned, and a name with no match throws
            ' IndexOutOfRangeException.
            Return pObject.GetMember(pMemberName)(0)
        Else
            Return pObject.GetType.GetMember(pMemberName)(0)
        End If
    End Function
End Class
