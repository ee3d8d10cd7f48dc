namespace DiagramDesigner {
    using System.Windows;
    
    
    /// <summary>
    /// Interaction logic for App.xaml: starts MainWindow.
    /// </summary>
    public partial class App : Application {
    }
}
