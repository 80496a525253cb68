Imports System.Reflection
Imports System.Runtime.Serialization
Imports PQView.Core.Data

''' <summary>
''' The licence refuses here (no licence can be made), so both data-layer constructors throw.
''' Tests begin behind that check: the objects are built without their constructors, and the
''' fields the constructors and field initialisers set are set here.
''' </summary>
Module BehindTheLicence

    ''' <summary>
    ''' Finds an instance field of any visibility on the object's runtime type. A misspelled name
    ''' makes GetField return Nothing, so the call throws NullReferenceException.
    ''' </summary>
    Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).SetValue(target, value)
    End Sub

    Function GetField(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).GetValue(target)
    End Function

    ''' <summary>
    ''' A Type as target calls a static method; any other object calls an instance method on its
    ''' runtime type. The first method matching the name and argument count wins, provided each
    ''' argument is Nothing, is assignable to its parameter, or meets a ByRef parameter. ByRef
    ''' results come back in args, which is how the tests read outputs.
    ''' </summary>
    Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Dim t As Type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Dim m = t.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic).
            First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length AndAlso
                      x.GetParameters().Select(Function(p, i) args(i) Is Nothing OrElse p.ParameterType.IsAssignableFrom(args(i).GetType()) OrElse p.ParameterType.IsByRef).All(Function(ok) ok))
        Return m.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    ''' <summary>PQViewConnections as New leaves it after its licence check.</summary>
    Function NewConnections() As PQViewConnections
        ' GetUninitializedObject runs neither the constructor nor field initialisers. Every field
        ' starts as Nothing, zero or False until it is set below, and any field not listed keeps
        ' that default.
        Dim c = CType(FormatterServices.GetUninitializedObject(GetType(PQViewConnections)), PQViewConnections)
        SetField(c, "m_DynamicSiteProps", New Dictionary(Of String, Type))
        c.AggregationFunction = AggregationFunction.MinAvgMax
        c.AggregationUnits = AggregationUnits.None
        c.AggregationInterval = 0
        c.ExtendedSiteNameFormat = "[{0}].{1}"
        c.UseExtendedSiteNameFormat = PQViewConnections.UseExtendedSiteName.MultipleConnecions
        SetField(c, "PQViewConnID", New Dictionary(Of Integer, IPQViewConnection))
        SetField(c, "PQViewConnName", New Dictionary(Of String, Integer))
        SetField(c, "m_intQueryTimeout", 60)
        SetField(c, "m_unitsSettings", New PQView.Core.Config.PQViewUnits)
        SetField(c, "m_defaultSiteProperties", New Dictionary(Of DefaultSiteProperties, String))
        SetField(c, "isDisposing", False)
        SetField(c, "m_MaxSamples", 100000)
        Return c
    End Function

    ''' <summary>PQView3Connection as New leaves it after its licence check.</summary>
    Function NewConnection() As PQView3Connection
        ' Same approach for a single connection: only the fields set here get values.
        Dim c = CType(FormatterServices.GetUninitializedObject(GetType(PQView3Connection)), PQView3Connection)
        SetField(c, "p_DatalogLoadingType", GetType(List(Of Sample)))
        SetField(c, "p_DatalogStorageType", GetType(List(Of Sample)))
        SetField(c, "m_blnDatabase", False)
        SetField(c, "m_intErrNumber", 0)
        SetField(c, "m_intRecordCountMax", 10000)
        SetField(c, "m_blnUseLocalTime", True)
        SetField(c, "m_intQueryTimeout", 60)
        SetField(c, "m_intSiteCount", 0)
        Return c
    End Function

End Module
