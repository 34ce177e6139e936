// Stand-in for the company's modules (HVRcontab.exe, HVRpos.exe, …) and for AnyDesk: it shows a
// window named after its own file, so that a start can be seen, and runs until it is closed.
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

static class Modulo {
	[STAThread]
	static void Main() {
		string nombre = Path.GetFileNameWithoutExtension(Application.ExecutablePath);
		// Mono lists every managed program under its runtime's name; a copy of the runtime named
		// after the module starts it again, so that the module shows by its own name, as on Windows.
		if (File.Exists("/proc/self/exe") && Environment.GetEnvironmentVariable("MODULO_COPIA") == null) {
			string copia = Path.Combine(Path.Combine(Path.GetTempPath(), "synonor-modulos"), nombre);
			if (!File.Exists(copia)) {
				Directory.CreateDirectory(Path.GetDirectoryName(copia));
				File.Copy("/proc/self/exe", copia);
			}
			ProcessStartInfo inicio = new ProcessStartInfo(copia, "\"" + Application.ExecutablePath + "\"");
			inicio.UseShellExecute = false;
			inicio.EnvironmentVariables["MODULO_COPIA"] = "1";
			Process.Start(inicio);
			return;
		}
		Application.Run(new Form { Text = nombre });
	}
}
