/*
 * Collects the inputs for a fault current calculation and enables OK only when all three are
 * usable. The Zf text must parse as a complex number or be empty, and both combo boxes must have
 * had a selection change. Each handler updates its own flag and then recomputes the button state
 * from all three flags.
 */
namespace DiagramDesigner.Forms {
    using System.Windows;
    using System.Windows.Controls;
    using MathNet.Numerics;
    using Window = System.Windows.Window;
    
    
    /// <summary>
    /// Interaction logic for FaultCurrentCalculation.xaml
    /// </summary>
    public partial class FaultCurrentCalculation : Window {
        /// <summary>
        /// All three flags start false, and none is set until its control raises its event.
        /// </summary>
        private bool zf = false;
        private bool fault = false;
        private bool node = false;
        
        public FaultCurrentCalculation() {
            this.InitializeComponent();
        }
        
        private void btnOK_Click(object sender, RoutedEventArgs e) {
            DialogResult = true;
        }
        
        private void txtZf_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                // Empty text skips the parse and counts as valid. The parsed value is thrown away;
                // the only thing checked is whether ToComplex32 throws.
                if (textbox.Text != "")
                    textbox.Text.ToComplex32();
                zf = true;
            } catch {
                zf = false;
            }
            btnOK.IsEnabled = zf && fault && node;                
        }
        
        private void cboFault_SelectionChanged(object sender, SelectionChangedEventArgs e) {
            // Any selection change counts, and neither this flag nor node is ever cleared
            // afterwards.
            fault = true;
            btnOK.IsEnabled = zf && fault && node;
        }
        
        private void cboNode_SelectionChanged(object sender, SelectionChangedEventArgs e) {
            node = true;
            btnOK.IsEnabled = zf && fault && node;
        }
    }
}
