namespace DiagramDesigner.Forms {
    using System.Windows;
    using System.Windows.Controls;
    
    
    /// <summary>
    /// Interaction logic for Notepad.xaml
    /// </summary>
    public partial class Notepad : Window {
        /// <summary>
        /// Only loads the layout; no code here reads or stores the text.
        /// </summary>
        public Notepad() {
            this.InitializeComponent();
        }
    }
}
