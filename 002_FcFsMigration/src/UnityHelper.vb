Imports System.Reflection

''' <summary>
''' Gives each command or service a container and fills its &lt;Dependency&gt; properties, Protected
''' ones included (Unity's BuildUp leaves those empty under Mono).
''' </summary>
Friend Class UnityHelper

    ''' <summary>
    ''' Registrations shared by all containers: the program start registers its ConnectionFactory here.
    ''' </summary>
    Public Shared ReadOnly Property Container As IUnityContainer = New UnityContainer().RegisterType(Of ILogger, Logger)()

    Public Shared Function GetPropertyInjectionContainer(Of T)(instance As T) As IUnityContainer
        Dim child = Container.CreateChildContainer()
        FillDependencies(child, instance)
        Return child
    End Function

    Private Shared Sub FillDependencies(container As IUnityContainer, instance As Object)
        For Each prop In instance.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If prop.IsDefined(GetType(DependencyAttribute), True) AndAlso prop.CanWrite AndAlso prop.GetValue(instance) Is Nothing Then
                Dim value = container.Resolve(prop.PropertyType)
                FillDependencies(container, value)
                prop.SetValue(instance, value)
            End If
        Next
    End Sub

End Class
