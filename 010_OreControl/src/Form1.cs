/*
 * Bare form with an 800×450 client area and a default caption; it creates a component container
 * that Dispose releases, and it passes itself to DialogLayout.Fit while loading.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using OreControl.Services;
using OreControl.Models;
using RMFreeCore.Localization;
using QuavaRex.Display;


namespace OreControl
{
    public class Form1 : Form
    {
        private IContainer components = null;
        public Form1()
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new Container();
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(800, 450);
            Text = "Form1";
        }

        protected override void OnLoad(EventArgs e)
        {
            // Fit is called before base.OnLoad raises the Load event, so it runs ahead of any Load
            // handlers.
            DialogLayout.Fit(this);
            base.OnLoad(e);
        }
    }
}
