namespace DiagramDesigner.Forms {
    using System.Windows;
    using System.Windows.Controls;
    
    
    /// <summary>
    /// Interaction logic for NodeName.xaml
    /// </summary>
    public partial class NodeName : Window {
        public NodeName() {
            this.InitializeComponent();
            txtName.Focus();
        }
        
        /// <summary>
        /// Accepts without checking the name; any text, even empty, is left in txtName.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e) {
            DialogResult = true;
        }
    }
}
