/*
 * Keeps a power network as a list of branches, each built from one or two node names and a
 * properties dialog, and runs a fault calculation on it. Each add button asks for nodes, fills a
 * properties dialog with default data and, on OK, stores the branch and shows it in the list box.
 * The fault button builds a fresh network from the stored branches, takes the fault type, node and
 * impedance from a dialog, and shows per-phase results in a separate window. Any exception during
 * the calculation is shown in a message box.
 */
namespace DiagramDesigner {
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Windows;
    using System.Windows.Media.Effects;
    using MathNet.Numerics;
    using MathNet.Numerics.LinearAlgebra;
    using Window = System.Windows.Window;
    using CYLEREN.PowerNetworks;
    using DiagramDesigner.Forms;
    
    
    /// <summary>
    /// Interaction logic for MainWindow.xaml: holds the network as a list of branches, adds them
    /// through the dialogs and computes a fault on it.
    /// </summary>
    public partial class MainWindow : Window {
        /// <summary>
        /// Only AddBranch appends to this list, so it matches lstBranchs entry for entry. Every
        /// fault run rebuilds the network from it.
        /// </summary>
        private List<Branch> branchs = new List<Branch>();
        
        public MainWindow() {
            this.InitializeComponent();
        }
        
        /// <summary>
        /// Asks one node name; null when the dialog is closed without OK.
        /// </summary>
        private Node? AskNode(string help) {
            NodeName dialog = new NodeName { Owner = this };
            dialog.textHelp.Text = help;
            // ShowDialog returns bool?, so Cancel and closing the window (false or null) both give
            // null.
            return dialog.ShowDialog() == true ? new Node(dialog.txtName.Text) : (Node?)null;
        }
        
        /// <summary>
        /// Blurs this window while the properties dialog is open.
        /// </summary>
        private bool ShowProperties(Window dialog) {
            dialog.Owner = this;
            // ShowDialog blocks until the dialog closes, so the blur stays for exactly that time.
            // It is removed before returning, on OK and on cancel alike.
            Effect = new BlurEffect();
            bool ok = dialog.ShowDialog() == true;
            Effect = null;
            return ok;
        }
        
        private void AddBranch(Branch data, Node node1, Node node2) {
            // The dialog's data has no nodes, so a new branch is made that keeps its name and item
            // and adds the chosen pair in the given order.
            Branch branch = new Branch(data.Name, Tuple.Create(node1, node2), data.Item);
            branchs.Add(branch);
            // For a generator on node B1 the entry reads "GND - B1: " followed by the branch's own
            // text.
            lstBranchs.Items.Add(string.Format("{0} - {1}: {2}", node1.name, node2.name, branch));
        }
        
        private static Branch NewData(PowerItemTypes type) {
            // Default data has an empty name, no nodes, and an item with only its type set.
            return new Branch("", null, new PowerItem { PowerItemType = type });
        }
        
        private void btnGenerator_Click(object sender, RoutedEventArgs e) {
            Node? node = AskNode("Nodo del generador (el otro es GND)");
            if (node == null) return;
            GeneratorProperties dialog = new GeneratorProperties { win = this };
            // The generator starts with E = 1 so the dialog has a value to show. At fault time the
            // first generator's E becomes the network's prefault voltage.
            dialog.SecuenceData = new Branch("", null, new PowerItem { PowerItemType = PowerItemTypes.PowerGenerator, E = Complex32.One });
            if (ShowProperties(dialog)) AddBranch(dialog.SecuenceData, Node.GND(), node.Value);
        }
        
        private void btnTransformer_Click(object sender, RoutedEventArgs e) {
            Node? node1 = AskNode("Nodo 1 del transformador");
            // The second question is only asked if the first is answered. Cancelling either one
            // leaves node2 null and ends the handler.
            Node? node2 = node1 == null ? null : AskNode("Nodo 2 del transformador");
            if (node2 == null) return;
            TransformerProperties dialog = new TransformerProperties { win = this };
            // Dyn: delta on the first winding, grounded wye on the second.
            dialog.SecuenceData = new Branch("", null, new PowerItem { PowerItemType = PowerItemTypes.PowerTransformer, PowerCnnType1 = PowerConnectionTypes.delta, PowerCnnType2 = PowerConnectionTypes.wye_gnd });
            if (ShowProperties(dialog)) AddBranch(dialog.SecuenceData, node1.Value, node2.Value);
        }
        
        private void btnLine_Click(object sender, RoutedEventArgs e) {
            Node? node1 = AskNode("Nodo 1 de la línea");
            Node? node2 = node1 == null ? null : AskNode("Nodo 2 de la línea");
            if (node2 == null) return;
            TransmisionLineProperties dialog = new TransmisionLineProperties { win = this };
            dialog.SecuenceData = NewData(PowerItemTypes.TransmisionLine);
            if (ShowProperties(dialog)) AddBranch(dialog.SecuenceData, node1.Value, node2.Value);
        }
        
        private void btnShunt_Click(object sender, RoutedEventArgs e) {
            Node? node = AskNode("Nodo del shunt (el otro es GND)");
            if (node == null) return;
            ShuntProperties dialog = new ShuntProperties { win = this };
            dialog.SecuenceData = NewData(PowerItemTypes.Shunt);
            if (ShowProperties(dialog)) AddBranch(dialog.SecuenceData, Node.GND(), node.Value);
        }
        
        /// <summary>
        /// Builds the network, asks for the fault and shows the phase currents and voltages at the
        /// fault node; a network that cannot be ordered shows the library's message.
        /// </summary>
        private void btnFault_Click(object sender, RoutedEventArgs e) {
            try {
                // The network is built on each click, so branches added since the last run are
                // included. Errors from building or ordering it reach the catch below.
                PowerNetwork network = new PowerNetwork(branchs);
                network.CreateMatrix();
                // The first generator's E is the prefault voltage; without one E stays 1.
                Predicate<Branch> generator = b => b.Item.PowerItemType == PowerItemTypes.PowerGenerator;
                if (branchs.Exists(generator)) network.E = branchs.Find(generator).Item.E;
                
                FaultCurrentCalculation dialog = new FaultCurrentCalculation { Owner = this };
                dialog.cboFault.ItemsSource = Enum.GetValues(typeof(FaultTypes));
                // GND is left out because it is the reference and cannot be chosen as the fault
                // node.
                dialog.cboNode.ItemsSource = network.Nodes.Select(n => n.name).Where(n => n != "GND").ToList();
                dialog.txtZf.Text = "0";
                if (dialog.ShowDialog() != true) return;
                
                FaultTypes fault = (FaultTypes)dialog.cboFault.SelectedItem;
                string node = (string)dialog.cboNode.SelectedItem;
                // An empty box counts as a bolted fault (Zf = 0). Text that ToComplex32 cannot
                // parse throws, and the catch shows the error.
                Complex32 zf = dialog.txtZf.Text == "" ? Complex32.Zero : dialog.txtZf.Text.ToComplex32();
                Matrix<Complex32> current, voltage;
                switch (fault) {
                    case FaultTypes.TriPhase:
                        current = network.I_FaultTriPhase(node, zf);
                        voltage = network.U_FaultTriPhase(node, zf);
                        break;
                    case FaultTypes.PhaseGND:
                        current = network.I_FaultPhaseGND(node, zf);
                        voltage = network.U_FaultPhaseGND(node, zf);
                        break;
                    case FaultTypes.PhasePhase:
                        current = network.I_FaultPhasePhase(node, zf);
                        voltage = network.U_FaultPhasePhase(node, zf);
                        break;
                    // Besides PhasePhaseGND, any value not matched above also falls here.
                    default:
                        current = network.I_FaultPhasePhaseGND(node, zf);
                        voltage = network.U_FaultPhasePhaseGND(node, zf);
                        break;
                }
                
                string text = string.Format("Falla {0} en el nodo {1}, Zf = {2}\r\n", fault, node, zf);
                // Row p of each result holds phase a, b or c for p = 0, 1, 2, and only column 0 is
                // read.
                for (int p = 0; p < 3; p++)
                    text += string.Format("Fase {0}: I = {1}   U = {2}\r\n", "abc"[p], current[p, 0], voltage[p, 0]);
                Notepad notepad = new Notepad { Owner = this, Title = "Resultados" };
                notepad.txtNotePad.Text = text;
                // Show is modeless, so each run opens its own results window and the main window
                // stays usable.
                notepad.Show();
            } catch (Exception ex) {
                // Reports only the message, so the stack trace is lost.
                MessageBox.Show(this, ex.Message, "Falla");
            }
        }
    }
}
