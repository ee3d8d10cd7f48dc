using System;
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
    /// Interaction logic for TransformerProperties.xaml
    /// </summary>
    public partial class TransformerProperties : Window
    {
        /// <summary>
        /// Fill SecuenceData after construction; until then item is a blank PowerItem and the
        /// combo handlers would read a null SecuenceData.
        /// </summary>
        public TransformerProperties()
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
            // The new Branch wraps the same item the text boxes and combos have been writing to,
            // so the edited values reach the caller through SecuenceData.
            SecuenceData = new Branch(item.PowerItemType.ToString(), null, item);
            this.DialogResult = true;
        }

        /// <summary>
        /// Owner-side window; this class never reads or writes it.
        /// </summary>
        public Window win { get; set; }

        private Branch secuenceData;
        /// <summary>
        /// The setter swaps item for the incoming Branch's Item before filling the boxes, so every
        /// TextChanged raised here writes into item, a copy of that Item.
        /// </summary>
        public Branch SecuenceData
        {
            get { return this.secuenceData; }
            set
            {
                secuenceData = value;

                // Assing data PowerItem to textboxt atributes.
                item = secuenceData.Item;
                // Setting Text raises txtZ1_TextChanged, which also overwrites Z2 and Z0 with Z1.
                txtZ1.Text = secuenceData.Item.Z1.ToString();
                txtZt.Text = secuenceData.Item.Zt.ToString();
                txtZtt.Text = secuenceData.Item.Ztt.ToString();
                if (item.PowerCnnType1 == PowerConnectionTypes.wye || item.PowerCnnType1 == PowerConnectionTypes.wye_gnd)
                {
                    cboCnn1.Items.Add("Estrella con neutro a tierra.");
                    cboCnn1.Items.Add("Estrella.");
                    // Index 0 is the grounded wye and index 1 the plain one, as the selection
                    // handler maps 0 to wye_gnd and 1 to wye, so the two views must be kept together.
                    if (item.PowerCnnType1 == PowerConnectionTypes.wye)
                        cboCnn1.SelectedItem = cboCnn1.Items.GetItemAt(1);
                    else
                        cboCnn1.SelectedItem = cboCnn1.Items.GetItemAt(0);

                    cboCnn1.IsEnabled = true;
                    txtZt.IsEnabled = true;
                }
                else
                {
                    // A delta winding offers one entry and no choice, and its neutral impedance
                    // box stays disabled.
                    cboCnn1.Items.Add("Triágulo.");
                    cboCnn1.SelectedItem = cboCnn1.Items.GetItemAt(0);
                    cboCnn1.IsEnabled = false;
                    txtZt.IsEnabled = false;
                    lblZt.IsEnabled = false;
                }

                // Same rules as the first winding, applied to the second one and Ztt.
                if (item.PowerCnnType2 == PowerConnectionTypes.wye || item.PowerCnnType2 == PowerConnectionTypes.wye_gnd)
                {
                    cboCnn2.Items.Add("Estrella con neutro a tierra.");
                    cboCnn2.Items.Add("Estrella.");
                    if (item.PowerCnnType2 == PowerConnectionTypes.wye)
                        cboCnn2.SelectedItem = cboCnn2.Items.GetItemAt(1);
                    else
                        cboCnn2.SelectedItem = cboCnn2.Items.GetItemAt(0);

                    cboCnn2.IsEnabled = true;
                    txtZtt.IsEnabled = true;
                    lblZtt.IsEnabled = true;
                }
                else
                {
                    cboCnn2.Items.Add("Triágulo.");
                    cboCnn2.SelectedItem = cboCnn2.Items.GetItemAt(0);
                    cboCnn2.IsEnabled = false;
                    txtZtt.IsEnabled = false;
                    lblZtt.IsEnabled = false;
                }
            }
        }
        /// <summary>
        /// Per-field parse results; btnOK is enabled only while all three are true. They start true
        /// because the boxes are filled from valid values.
        /// </summary>
        private bool z1 = true;
        private bool zt = true;
        private bool ztt = true;
        private PowerItem item = new PowerItem();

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
                if (txt.Text == null)
                    item.Z1 = Complex32.Zero;
                else
                    item.Z1 = txt.Text.ToComplex32();

                // Z2 and Z0 follow Z1 here, so this dialog never keeps separate negative- or
                // zero-sequence values.
                item.Z2 = item.Z1;
                item.Z0 = item.Z1;
                lblErrorZ1.Content = String.Empty;
                z1 = true;
            }
            catch
            {
                // On a failed parse the item keeps its previous value; only the flag and label
                // change.
                lblErrorZ1.Content = "Debe ser un complejo (z = a + jb)";
                z1 = false;
            }
            // Recomputed on every edit so one bad field blocks acceptance until it parses again.
            btnOK.IsEnabled = z1 && ztt && zt;
        }

        private void txtZt_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txt = sender as TextBox;
            try
            {
                if (txt.Text == null)
                    item.Zt = Complex32.Zero;
                else
                    item.Zt = txt.Text.ToComplex32();
                lblErrorZt.Content = String.Empty;
                zt = true;
            }
            catch 
            {
                lblErrorZt.Content = "Debe ser un complejo (z = a + jb)";
                zt = false;
            }
            btnOK.IsEnabled = z1 && zt && ztt;

        }

        private void txtZtt_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox txt = sender as TextBox;
            try
            {
                if (txt.Text == null)
                    item.Ztt = Complex32.Zero;
                else
                    item.Ztt = txt.Text.ToComplex32();
                lblErrorZtt.Content = String.Empty;
                ztt = true;
            }
            catch
            {
                lblErrorZtt.Content = "Debe ser un complejo (z = a + jb)";
                ztt = false;
            }
            btnOK.IsEnabled = z1 && zt && ztt;
        }

        private void cboCnn1_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Reads the connection type the dialog opened with: PowerItem is a Structure, so
            // SecuenceData.Item is a copy that this handler's changes to item do not reach.
            if (SecuenceData.Item.PowerCnnType1 != PowerConnectionTypes.delta)
            {
                if (cboCnn1.SelectedIndex == 1)
                {
                    item.PowerCnnType1 = PowerConnectionTypes.wye;
                    // Setting the text raises txtZt_TextChanged, which stores zero in item.Zt and
                    // clears any error for that field.
                    txtZt.Text = Complex32.Zero.ToString();
                    txtZt.IsEnabled = false;
                    lblZt.IsEnabled = false;
                }
                else
                {
                    item.PowerCnnType1 = PowerConnectionTypes.wye_gnd;
                    txtZt.IsEnabled = true;
                    lblZt.IsEnabled = true;
                }
            }
        }

        /// <summary>
        /// Mirrors cboCnn1_SelectionChanged for the second winding and Ztt.
        /// </summary>
        private void cboCnn2_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (SecuenceData.Item.PowerCnnType2 != PowerConnectionTypes.delta)
            {
                if (cboCnn2.SelectedIndex == 1)
                {
                    item.PowerCnnType2 = PowerConnectionTypes.wye;
                    // Also goes through txtZtt_TextChanged, storing zero in item.Ztt.
                    txtZtt.Text = Complex32.Zero.ToString();
                    txtZtt.IsEnabled = false;
                    lblZtt.IsEnabled = false;
                }
                else
                {
                    item.PowerCnnType2 = PowerConnectionTypes.wye_gnd;
                    txtZtt.IsEnabled = true;
                    lblZtt.IsEnabled = true;
                }
            }
        }
    }
}
