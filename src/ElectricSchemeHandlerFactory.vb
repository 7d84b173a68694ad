Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports CefSharp
Imports CefSharp.Handler
Imports CefSharp.ResourceHandler
Imports CefSharp.Structs
Imports Newtonsoft.Json
Public Class ElectricSchemeHandlerFactory
    Implements ISchemeHandlerFactory

    ''' <summary>
    ''' Keys are "&lt;entry assembly name&gt;.&lt;simple type name&gt;" in lower case, and the
    ''' dictionary also compares ignoring case. Types with the same simple name in different
    ''' namespaces share one key, and only the first one enumerated is kept.
    ''' </summary>
    Private ReadOnly _dicTypes As Dictionary(Of String, Type) = New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _webUI As WebUI = Nothing

    Public Sub New(webUI As WebUI)

        _webUI = webUI

        ' Every type of the entry assembly is indexed once here; the lookup methods below read
        ' only this map, apart from their GetType fallbacks.
        For Each type As Type In Reflection.Assembly.GetEntryAssembly.GetTypes

            If Not _dicTypes.ContainsKey(String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, type.Name).ToLower) Then
                _dicTypes.Add(String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, type.Name).ToLower, type)
            End If

        Next

    End Sub

    ''' <summary>
    ''' A name without a dot gets the entry assembly name as prefix: "Home" in assembly "MyApp"
    ''' becomes "MyApp.Home", looked up as "myapp.home". On a hit the type's real FullName is used,
    ''' so a type in a deeper namespace is still found. On a miss the name is passed as written to
    ''' GetType, which matches case exactly.
    ''' </summary>
    Friend Function createInstanceByName(ByVal typeName As String) As IPageHandler
        'Ignore case
        If Not typeName.Contains(".") Then 'we assume default namescape

            typeName = String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, typeName)

        End If

        Dim resolvedTypeName = ""

        If _dicTypes.ContainsKey(typeName.ToLower) Then
            resolvedTypeName = _dicTypes.Item(typeName.ToLower).FullName
        Else
            resolvedTypeName = typeName
        End If

        ' GetType returns Nothing when no type matches. The check below rejects only a type that
        ' was found but does not implement IPageHandler.
        Dim handlerType As Type = Reflection.Assembly.GetEntryAssembly.GetType(resolvedTypeName)

        If handlerType IsNot Nothing AndAlso Not GetType(IPageHandler).IsAssignableFrom(handlerType) Then
            Throw New InvalidCastException(String.Format("Type '{0}' does not implement IPageHandler.", handlerType.FullName))
        End If

        ' The type needs a public parameterless constructor. Activator.CreateInstance throws
        ' ArgumentNullException when handlerType is Nothing.
        Return CType(Activator.CreateInstance(handlerType), IPageHandler)

    End Function

    ''' <summary>
    ''' Uses the same name normalization as createInstanceByName but consults only the map, so a
    ''' name that only the GetType fallback would resolve counts as absent.
    ''' </summary>
    Friend Function classExistsInAssembly(ByVal typeName As String) As Boolean
        'Ignore case
        If Not typeName.Contains(".") Then 'we assume default namescape

            typeName = String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, typeName)

        End If

        If _dicTypes.ContainsKey(typeName.ToLower) Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Returns True only for a method that is public, instance and declared on the type itself (not
    ''' inherited), has a non-void return and exactly two parameters, and whose name equals funcName
    ''' ignoring case.
    ''' </summary>
    Function functionExistsInInstance(ByVal typeName As String, ByVal funcName As String) As Boolean
        'Ignore case
        If Not typeName.Contains(".") Then 'we assume default namescape

            typeName = String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, typeName)

        End If

        If (_dicTypes.ContainsKey(typeName.ToLower)) Then

            For Each Method As System.Reflection.MethodInfo In _dicTypes.Item(typeName.ToLower).GetMethods(Reflection.BindingFlags.DeclaredOnly Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If Method.ReturnType.Name = "Void" Then Continue For
                If Method.GetParameters.Count <> 2 Then Continue For
                If Method.Name.ToLower = funcName.ToLower Then Return True
            Next

            Return False

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Picks a handler from the scheme name, ignoring case. For http and https the choice depends
    ''' on the start of the URL.
    ''' </summary>
    Public Function Create(browser As IBrowser, frame As IFrame, schemeName As String, request As IRequest) As IResourceHandler Implements ISchemeHandlerFactory.Create

        Select Case schemeName.ToLower

            ' fs and tmp pass True as the second SchemeApp argument; app, disk and applicationdata
            ' use the one-argument constructor.
            Case "fs", "tmp"
                Return New SchemeApp(_webUI, True)

            Case "app", "disk", "applicationdata"
                Return New SchemeApp(_webUI)

            Case "exe"
                Return New SchemeEXE
            Case "dll", "aus"
                Return New SchemeDLL
            Case "clr", "modal", "eui"

                Return New SchemeCLR(Me, _webUI)

            Case "http"

                If request.Url.ToLower.StartsWith("http://clr/") OrElse request.Url.ToLower.StartsWith("http://eui/") OrElse request.Url.ToLower.StartsWith("http://fs/") OrElse request.Url.ToLower.StartsWith("http://tmp/") Then

                    'loading from UI or fs resources
                    If Utils.isBinaryMimeType(request.Url) = False Then

                        ' Non-binary resources go to SchemeCLR and binary ones to SchemeApp, which
                        ' is built without the True flag even for fs and tmp URLs.
                        Return New SchemeCLR(Me, _webUI)

                    Else

                        Return New SchemeApp(_webUI)

                    End If

                ElseIf request.Url.ToLower.Contains("http://ajax/") OrElse request.Url.ToLower.Contains("http://xhr/") Then

                    ' ajax and xhr are matched with Contains rather than StartsWith, so they match
                    ' anywhere in the URL.
                    Return New SchemeXHR(_webUI)

                ElseIf request.Url.StartsWith("http://app") Then

                    'we're loading a page from app://
                    Return New SchemeApp(_webUI)

                ElseIf request.Url.StartsWith("http://dll") Then

                    ' This test and the app test above have no trailing slash, so a host such as
                    ' "dllx" or "apple" also matches.
                    Return New SchemeDLL

                ElseIf request.Url.StartsWith("http://page/") Then

                    Return New SchemePage(_webUI)

                Else

                    ' Returning Nothing lets CefSharp handle the request normally instead of
                    ' through a custom handler.
                    Return Nothing

                End If

            Case "https"

                ' https routes only clr, app and dll; eui, fs, tmp, ajax and xhr URLs fall through
                ' to Nothing.
                If request.Url.ToLower.StartsWith("https://clr/") Then

                    Return New SchemeCLR(Me, _webUI)

                ElseIf request.Url.StartsWith("https://app") Then

                    'we're loading a page from app://
                    Return New SchemeApp(_webUI)

                ElseIf request.Url.StartsWith("https://dll") Then

                    Return New SchemeDLL

                Else

                    Return Nothing

                End If
            Case "ajax"

                Return New SchemeXHR(_webUI)

            Case "dyn"

                Return New SchemeDYN(_webUI)


            Case Else

                ' Any other registered scheme is answered by an HTML handler with no stream
                ' instead of Nothing.
                Return New ResourceHandler("text/html", Nothing)


        End Select

    End Function

    ''' <summary>
    ''' Unlike createInstanceByName, a map hit uses the stored Type directly rather than resolving
    ''' it again through FullName. A miss falls back to GetType on the normalized name.
    ''' </summary>
    Friend Function createModalInstanceByName(ByVal typeName As String) As IPageModal
        'Ignore case

        If Not typeName.Contains(".") Then 'we assume default namescape

            typeName = String.Format("{0}.{1}", Reflection.Assembly.GetEntryAssembly.GetName.Name, typeName)

        End If

        Dim modalType As Type

        If (_dicTypes.ContainsKey(typeName.ToLower)) Then

            modalType = _dicTypes.Item(typeName.ToLower)

        Else
            modalType = Reflection.Assembly.GetEntryAssembly.GetType(typeName)
        End If

        If modalType IsNot Nothing AndAlso Not GetType(IPageModal).IsAssignableFrom(modalType) Then
            Throw New InvalidCastException(String.Format("Type '{0}' does not implement IPageModal.", modalType.FullName))
        End If

        Return CType(Activator.CreateInstance(modalType), IPageModal)

    End Function

End Class
