Imports System.Windows

' Generic.xaml in this assembly holds the default styles of controls that set DefaultStyleKey.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
