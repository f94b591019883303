/*
 * Fills a fixed about dialog once, at construction, from attributes of the executing assembly. Its
 * OK button is both accept and cancel button, so Enter and Escape close it.
 */
using System;
using System.Reflection;
using System.Windows.Forms;

namespace SafetyGUI {
    /// <summary>
    /// Product, version, copyright, company and description from the assembly's attributes.
    /// </summary>
    public partial class AboutBox1 : Form {
        public AboutBox1() {
            InitializeComponent();
            Assembly assembly = Assembly.GetExecutingAssembly();
            // With no product attribute the ?. yields null, so the caption reads "About " and the
            // product label stays empty; the other attribute lines behave the same way.
            string product = assembly.GetCustomAttribute<AssemblyProductAttribute>()?.Product;
            Text = string.Format("About {0}", product);
            productLabel.Text = product;
            versionLabel.Text = string.Format("Version {0}", assembly.GetName().Version);
            copyrightLabel.Text = assembly.GetCustomAttribute<AssemblyCopyrightAttribute>()?.Copyright;
            companyLabel.Text = assembly.GetCustomAttribute<AssemblyCompanyAttribute>()?.Company;
            descriptionTextBox.Text = assembly.GetCustomAttribute<AssemblyDescriptionAttribute>()?.Description;
        }
    }
}
