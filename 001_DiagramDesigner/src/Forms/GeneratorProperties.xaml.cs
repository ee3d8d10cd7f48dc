/*
 * Edits a generator's five complex values Z1, Z2, Z0, Zt and E. Assigning SecuenceData takes that
 * branch's Item as the working item and writes each value into its text box. Each TextChanged
 * handler parses its box straight into item, shows or clears an error label, and sets a flag. OK
 * is enabled only while all five flags are true. On OK, item is marked as a generator and wrapped
 * in a new Branch, which the caller can read through SecuenceData.
 */
namespace DiagramDesigner.Forms {
    using System.Windows;
    using System.Windows.Controls;
    using MathNet.Numerics;
    using Window = System.Windows.Window;
    using CYLEREN.PowerNetworks;
    
    
    /// <summary>
    /// Interaction logic for GeneratorProperties.xaml
    /// </summary>
    public partial class GeneratorProperties : Window {
        public Window win { get; set; }
        
        /// <summary>
        /// A fresh PowerItem gives the handlers a target when the dialog is opened without
        /// SecuenceData being assigned.
        /// </summary>
        private PowerItem item = new PowerItem();
        private Branch secuenceData;

        public Branch SecuenceData {
            get { return secuenceData; }
            set {
                secuenceData = value;
                // item must be replaced before the text boxes are written. Setting Text raises
                // TextChanged, and the handlers parse into whatever item holds at that moment.
                item = secuenceData.Item;
                txtZ1.Text = secuenceData.Item.Z1.ToString();
                txtZ2.Text = secuenceData.Item.Z2.ToString();
                txtZ0.Text = secuenceData.Item.Z0.ToString();
                txtZt.Text = secuenceData.Item.Zt.ToString();
                txtE.Text = secuenceData.Item.E.ToString();
            }
        }

        /// <summary>
        /// The flags start true, so OK stays enabled until some box fails to parse.
        /// </summary>
        private bool z1 = true;
        private bool z2 = true;
        private bool z0 = true;
        private bool zt = true;
        private bool E = true;
        
        public GeneratorProperties() {
            this.InitializeComponent();
            txtZ1.Focus();
        }
        
        /// <summary>
        /// The new Branch is named after the type, e.g. "PowerGenerator", and goes through the setter,
        /// which refills the text boxes from item.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e) {
            // The type is set first because the new branch's name is taken from it.
            item.PowerItemType = PowerItemTypes.PowerGenerator;
            // The Branch wraps the same item the handlers have been writing into, so it carries
            // the last successfully parsed values.
            SecuenceData = new Branch(item.PowerItemType.ToString(), null, item);
            DialogResult = true;
        }
        
        /// <summary>
        /// When the text doesn't parse, item.Z1 keeps its last good value, the error label is
        /// shown, and z1 goes false.
        /// </summary>
        private void txtZ1_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.Z1 = Complex32.Zero; 
                else
                    item.Z1 = textbox.Text.ToComplex32();
                lblErrorZ1.Content = string.Empty;
                z1 = true;
            } catch {
                lblErrorZ1.Content = "Debe ser un complejo (z = a + jb)";
                z1 = false;
            }
            // OK needs every one of the five boxes to be valid, not only this one.
            btnOK.IsEnabled = z1 && z2 && z0 && zt && E;
        }
        
        /// <summary>
        /// Same pattern as Z1, applied to Z2 and its own label and flag.
        /// </summary>
        private void txtZ2_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.Z2 = Complex32.Zero;
                else
                    item.Z2 = textbox.Text.ToComplex32();
                lblErrorZ2.Content = string.Empty;
                z2 = true;
            } catch {
                lblErrorZ2.Content = "Debe ser un complejo (z = a + jb)";
                z2 = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0 && zt && E;
        }
        
        /// <summary>
        /// Same pattern as Z1, applied to Z0.
        /// </summary>
        private void txtZ0_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.Z0 = Complex32.Zero;
                else
                    item.Z0 = textbox.Text.ToComplex32();
                lblErrorZ0.Content = string.Empty;
                z0 = true;
            } catch {
                lblErrorZ0.Content = "Debe ser un complejo (z = a + jb)";
                z0 = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0 && zt && E;
        }
        
        /// <summary>
        /// Same pattern, but for the source value E, with the flag named E.
        /// </summary>
        private void txtE_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.E = Complex32.Zero;
                else
                    item.E = textbox.Text.ToComplex32();
                lblErrorE.Content = string.Empty;
                E = true;
            } catch {
                lblErrorE.Content = "Debe ser un complejo (z = a + jb)";
                E = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0 && zt && E;
        }
        
        /// <summary>
        /// Same pattern as Z1, applied to Zt.
        /// </summary>
        private void txtZt_TextChanged(object sender, TextChangedEventArgs e) {
            TextBox textbox = sender as TextBox;
            try {
                if (textbox.Text == null)
                    item.Zt = Complex32.Zero;
                else
                    item.Zt = textbox.Text.ToComplex32();
                lblErrorZt.Content = string.Empty;
                zt = true;
            } catch {
                lblErrorZt.Content = "Debe ser un complejo (z = a + jb)";
                zt = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0 && zt && E;
        }
    }
}
