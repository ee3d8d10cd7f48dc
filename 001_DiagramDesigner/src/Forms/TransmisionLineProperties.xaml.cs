using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Numerics;
using CYLEREN.PowerNetworks;
using System.Windows.Media.Effects;
using System.Runtime.CompilerServices;
using MathNet.Numerics;
using Window = System.Windows.Window;

namespace DiagramDesigner.Forms
{
    /// <summary>
    /// Interaction logic for TransmisionLineProperties.xaml
    /// </summary>
    public partial class TransmisionLineProperties : Window
    {
        public TransmisionLineProperties()
        {
            this.InitializeComponent();
            txtZ1.Focus();
        }

        /// <summary>
        /// Initilize a new Instance <see cref="CYLEREN.PowerNetworks.Branch"/> when press button Ok (btnOK).
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // Unlike the transformer dialog, the branch gets an empty name; it still wraps the
            // edited item.
            SecuenceData = new Branch("", null, item);
            this.DialogResult = true;
        }

        /// <summary>
        /// Removes the effect from the 'win' window when this window is closed.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Window_Closed(object sender, EventArgs e)
        {
            // win must be set before the dialog closes, otherwise this throws.
            this.win.Effect = null;
        }

        public Window win { get; set; }

        private Branch secuenceData;
        /// <summary>
        /// Replaces item with the incoming Branch's Item, so the TextChanged handlers fired by the
        /// three assignments below write into item, a copy of that Item.
        /// </summary>
        public Branch SecuenceData
        {
            get { return this.secuenceData; }
            set
            {
                secuenceData = value;

                // Assing data PowerItem to textboxt atributes.
                item = secuenceData.Item;
                // Each assignment fires its handler, which reparses the text; a value whose
                // ToString does not parse back would disable OK at once.
                txtZ1.Text = secuenceData.Item.Z1.ToString();
                txtZ2.Text = secuenceData.Item.Z2.ToString();
                txtZ0.Text = secuenceData.Item.Z0.ToString();
            }
        }

        /// <summary>
        /// Assing the impedance value of the text box with name "txtZ1" to the instance.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txtZ1_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txt = sender as TextBox;

            try
            {
                // Empty text is not null, so it goes to ToComplex32 and is handled by whatever
                // that returns or throws.
                if (txt.Text == null)
                    item.Z1 = Complex32.Zero;
                else
                    item.Z1 = txt.Text.ToComplex32();
                lblErrorZ1.Content = String.Empty;
                z1 = true;
            }
            catch
            {
                lblErrorZ1.Content = "Debe ser un complejo (z = a + jb)";
                // The item keeps its last valid Z1 while the field is invalid.
                z1 = false;
            }
            // OK needs all three sequence impedances to parse.
            btnOK.IsEnabled = z1 && z2 && z0;
        }

        private void txtZ2_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txt = sender as TextBox;
            try
            {
                if (txt.Text == null)
                    item.Z2 = Complex32.Zero;
                else
                    item.Z2 = txt.Text.ToComplex32();
                lblErrorZ2.Content = String.Empty;
                z2 = true;
            }
            catch 
            {
                lblErrorZ2.Content = "Debe ser un complejo (z = a + jb)";
                z2 = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0;

        }

        private void txtZ0_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txt = sender as TextBox;
            try
            {
                if (txt.Text == null)
                    item.Z0 = Complex32.Zero;
                else
                    item.Z0 = txt.Text.ToComplex32();
                lblErrorZ0.Content = String.Empty;
                z0 = true;
            }
            catch 
            {
                lblErrorZ0.Content = "Debe ser un complejo (z = a + jb)";
                z0 = false;
            }
            btnOK.IsEnabled = z1 && z2 && z0;
        }

        /// <summary>
        /// True at start because the fields are filled from stored values.
        /// </summary>
        private bool z1 = true;
        private bool z2 = true;
        private bool z0 = true;
        private PowerItem item = new PowerItem();
    }
}
