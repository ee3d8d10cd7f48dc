/*
 * Edits a shunt element through a single impedance box. Each successful parse writes the value
 * into Z1, Z2 and Z0 of the working item. Assigning SecuenceData takes the branch's Item and shows
 * its Z1. OK wraps item in a new Branch for the caller.
 */
namespace DiagramDesigner.Forms {
    using System.Windows;
    using System.Windows.Controls;
    using MathNet.Numerics;
    using Window = System.Windows.Window;
    using CYLEREN.PowerNetworks;
    
    
    /// <summary>
    /// Interaction logic for ShuntProperties.xaml
    /// </summary>
    public partial class ShuntProperties : Window {
        public Window win { get; set; }

        private PowerItem item = new PowerItem();

        private Branch secuenceData;

        public Branch SecuenceData {
            get { return secuenceData; }
            set {
                secuenceData = value;
                // item is replaced before the text is written, so the TextChanged handler parses
                // into the branch's item.
                item = secuenceData.Item;
                txtZ1.Text = secuenceData.Item.Z1.ToString();
            }
        }
        
        private bool z1 = true;
        
        public ShuntProperties() {
            this.InitializeComponent();
        }
        
        private void btnOK_Click(object sender, RoutedEventArgs e) {
            // Unlike the generator dialog, this never sets PowerItemType, so the name comes from
            // whatever type item already carries.
            SecuenceData = new Branch(item.PowerItemType.ToString(), null, item);
            DialogResult = true;
        }
        
        private void txtZ1_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.Z1 = Complex32.Zero;
                else
                    item.Z1 = textbox.Text.ToComplex32();
                // The single entered impedance is used for all three sequence values.
                item.Z2 = item.Z1;
                item.Z0 = item.Z1;
                lblErrorZ1.Content = string.Empty;
                z1 = true;
            } catch {
                lblErrorZ1.Content = "Debe ser un complejo (z = a + jb)";
                z1 = false;
            }
            // Only one input exists, so its flag alone decides whether OK is enabled.
            btnOK.IsEnabled = z1;
        }
    }
}
