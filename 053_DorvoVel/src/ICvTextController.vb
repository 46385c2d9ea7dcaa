' Written for the build: forms and panels that take the editor's text control.
Friend Interface ICvTextController
    Property TextController As TextControl.CvTextControl
End Interface
