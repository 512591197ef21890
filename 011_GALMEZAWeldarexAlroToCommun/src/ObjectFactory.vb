Imports System.Reflection

''' <summary>
''' Enables creating instances for a specified type or interface implementation, based on an input type name string.
''' </summary>
''' <remarks>The input type name string specifies both the class name and the assembly name.</remarks>
Public NotInheritable Class ObjectFactory
    Private Shared m_logger As Logger = LoggingManager.GetLogger

    'Caches the ConstructorInfo in a hashtable for performance
    Private Shared m_internalCache As Hashtable = Hashtable.Synchronized(New Hashtable)

    ''' <summary>
    ''' Private so the class can't be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new instance for the specified class name.
    ''' </summary>
    ''' <param name="typeName">The assembly qualified class name from which the actual type is built</param>
    ''' <returns>A new instance of the specified type</returns>
    ''' <remarks>
    ''' The class <paramref>typeName</paramref> parameter must implement a
    ''' parameterless contructor and can be any class, even classes not
    ''' part of the .NET framework.
    ''' </remarks>
    Public Shared Function Create(ByVal typeName As String) As Object
        Dim internalConstructor As ConstructorInfo = Nothing
        ' The cache is keyed by the exact string passed in, so "A.B, C" and "A.B,C" are
        ' resolved and cached separately. A missing key yields Nothing.
        Dim cachedConstructor As Object = m_internalCache(typeName)

        If cachedConstructor Is Nothing Then
            'the constructor info is not yet in our hashtable -> resolves the type
            Dim internalType As Type = ResolveType(typeName)
            If internalType Is Nothing Then
                Throw New ArgumentException("Can't load type " & typeName)
            End If

            'Bind to the default constructor
            Dim paramTypes(-1) As Type
            ' An empty Type array selects the public parameterless constructor, which
            ' Invoke(Nothing) below calls.
            internalConstructor = internalType.GetConstructor(paramTypes)
            If internalConstructor Is Nothing Then
                Throw New ArgumentException("Can't instantiate type " & typeName)
            End If

            'Adds it to our hashtable
            m_internalCache(typeName) = internalConstructor
        Else
            internalConstructor = CType(cachedConstructor, ConstructorInfo)
        End If

        'We pass a null array as parameters
        Dim instance As Object = internalConstructor.Invoke(Nothing)
        If instance Is Nothing Then
            m_logger.Error("impossible d'instancier le type: " + typeName)
            ' The entry is evicted so the next call resolves the type again instead of
            ' reusing the cached constructor.
            m_internalCache.Remove(typeName)
            Throw New ArgumentException("Can't instantiate type " & typeName)
        Else
            Return instance
        End If
    End Function

    'Resolves the type and raises a specific exception when the
    'assembly cannot be loaded.
    Private Shared Function ResolveType(ByVal typeString As String) As Type
        'Type string is expected to be 'Namespace.Classname, AssemblyName'
        Dim index As Integer = typeString.IndexOf(",")
        ' Only the first comma splits the string. For "Ns.Cls, Asm, Culture=neutral",
        ' typeName is "Ns.Cls" and assemblyName keeps "Asm, Culture=neutral". A string
        ' with no comma gives index -1, and Substring throws.
        Dim typeName As String = typeString.Substring(0, index).Trim
        Dim assemblyName As String = typeString.Substring(index + 1).Trim

        'Loads the assembly
        Dim typeAssembly As System.Reflection.Assembly = Nothing
        ' Any load failure, including a name rejected by AssemblyName, surfaces as
        ' ArgumentException. GetType below returns Nothing for an unknown type instead of
        ' throwing, and Create checks for that.
        Try
            typeAssembly = System.Reflection.Assembly.Load(New System.Reflection.AssemblyName(assemblyName))
        Catch
            'The assembly cannot be loaded
            Throw New ArgumentException("Can't load assembly " & assemblyName)
        End Try

        'Loads the type (ThrowOnError = false, IgnoreCase=false)
        Return typeAssembly.GetType(typeName, False, False)
    End Function
End Class
