// The host's part of the add-in's start (a stand-in for PowerPoint loading a COM add-in): finds the class registered as
// _DraleZaWebAddin.Connect in the add-in's assembly, creates it with the in-memory PowerPoint and calls it as PowerPoint
// does: OnConnection, GetCustomUI, the ribbon's onLoad, CTPFactoryAvailable, OnStartupComplete, the onAction callback
// of a ribbon control named on the command line, OnBeginShutdown and OnDisconnection. It prints what happened.
// Usage: PowerPointHost.exe PATH\QualeNo.dll [CONTROL-ID ...]
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using Extensibility;
using Microsoft.Office.Core;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace PowerPointHost
{
    public class Ribbon : IRibbonUI
    {
        public List<string> Invalidated { get; } = new List<string>();

        public void InvalidateControl(string ControlID)
        {
            Invalidated.Add(ControlID);
        }
    }

    public class RibbonControl : IRibbonControl
    {
        public RibbonControl(string id)
        {
            Id = id;
        }

        public string Id { get; private set; }
    }

    public static class Program
    {
        public const string PROG_ID = "_DraleZaWebAddin.Connect";

        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: PowerPointHost.exe PATH/QualeNo.dll [CONTROL-ID ...]");
                return 2;
            }
            PowerPoint.Application application = new PowerPoint.Application();
            application.CreatePresentation("Presentation1");
            try
            {
                Run(Assembly.LoadFrom(args[0]), application, args.Skip(1).ToArray());
                return 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("failed: " + (ex is TargetInvocationException ? ex.InnerException : ex));
                return 1;
            }
        }

        /// <summary> Creates the add-in by its ProgId and takes it through its life in the application. </summary>
        public static object Run(Assembly addin, PowerPoint.Application application, params string[] controls)
        {
            Type connectType = CTPFactory.TypesOf(addin).Single(t => t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(p => p.Value == PROG_ID));
            object connect = Activator.CreateInstance(connectType);
            Console.WriteLine("created " + connectType.FullName);
            Array custom = new object[0];

            ((IDTExtensibility2)connect).OnConnection(application, ext_ConnectMode.ext_cm_Startup, null, ref custom);
            Console.WriteLine("OnConnection done");

            XDocument ui = XDocument.Parse(((IRibbonExtensibility)connect).GetCustomUI("Microsoft.PowerPoint.Presentation"));
            Console.WriteLine("GetCustomUI: " + ui.Descendants().Count(e => e.Attribute("id") != null) + " controls");
            Ribbon ribbon = new Ribbon();
            Invoke(connect, (string)ui.Root.Attribute("onLoad"), ribbon);
            Console.WriteLine("ribbon loaded");

            ((ICustomTaskPaneConsumer)connect).CTPFactoryAvailable(new CTPFactory());
            ((IDTExtensibility2)connect).OnStartupComplete(ref custom);
            Console.WriteLine("OnStartupComplete done");

            foreach (string id in controls)
            {
                XElement control = ui.Descendants().FirstOrDefault(e => (string)e.Attribute("id") == id);
                string onAction = (string)control?.Attribute("onAction") ?? "callbackOnAction";
                Invoke(connect, onAction, new RibbonControl(id));
                Console.WriteLine("clicked " + id);
            }

            ((IDTExtensibility2)connect).OnBeginShutdown(ref custom);
            ((IDTExtensibility2)connect).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Console.WriteLine("OnDisconnection done; the ribbon was invalidated " + ribbon.Invalidated.Count + " times");
            return connect;
        }

        private static void Invoke(object connect, string callback, params object[] args)
        {
            MethodInfo method = connect.GetType().GetMethod(callback, BindingFlags.Public | BindingFlags.Instance);
            if (method == null)
            {
                throw new MissingMethodException(connect.GetType().FullName, callback);
            }
            if (method.GetParameters().Length == 2 && args.Length == 1)
            {
                args = new[] { args[0], (object)true };   // a toggle button's onAction: pressed
            }
            method.Invoke(connect, args);
        }
    }
}
