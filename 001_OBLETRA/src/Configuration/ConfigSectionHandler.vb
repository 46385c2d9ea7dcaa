' Two handlers for custom configuration sections: one deserializes the section's XML element into
' the type a subclass names through ConfigurationType, using Utility.XmlSerializeHelper, and the
' other returns the section node unchanged for the caller to read.
Option Strict On
Imports System.Configuration
Imports System.Xml


Namespace Configuration
    Public MustInherit Class XmlSerializerConfigurationSectionHandler
        Implements IConfigurationSectionHandler

        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
            ' DirectCast throws InvalidCastException if the section node is not an element.
            Dim xmlElem As XmlElement = DirectCast(section, XmlElement)
            Return Utility.XmlSerializeHelper.Deserialize(ConfigurationType, xmlElem)
        End Function

        Public MustOverride ReadOnly Property ConfigurationType() As Type
    End Class

    Public Class XmlElementConfigurationSectionHandler
        Implements IConfigurationSectionHandler

        Public Function Create(ByVal parent As Object, ByVal configContext As Object, ByVal section As XmlNode) As Object Implements System.Configuration.IConfigurationSectionHandler.Create
            Return section
        End Function
    End Class
End Namespace
