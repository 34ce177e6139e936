/*
 * Asks the user and then runs the embedded Windows Installer package, or with exactly
 * --extract-only and a folder just writes the package there. The normal path compares the
 * installed and bundled versions, shows a message or a yes/no prompt, copies the resource into a
 * new temporary folder and waits for msiexec, which writes a verbose log. It returns msiexec's
 * code on success or cancel and 1 on any failure.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

// Lee el paquete empotrado, lo copia bajo una carpeta temporal del usuario y lanza
// msiexec. Con --extract-only solo copia el paquete a la carpeta indicada.
internal static class SetupAutonomo {
	[STAThread]
	static int Main(string[] args) {
		string carpetaTemporal = null;
		// No arguments means a normal install; any other mix than these two throws below.
		bool soloExtraer = args.Length == 2 && args[0] == "--extract-only";

		try {
			if (args.Length != 0 && !soloExtraer) {
				throw new ArgumentException("Argumentos no válidos.");
			}

			if (!soloExtraer) {
				Version empaquetado = new Version(SetupPackage.Version);
				Version instalado = DeteccionInstalacion.Buscar(
					SetupPackage.UpgradeCode,
					Path.Combine(DeteccionInstalacion.CarpetaDestino, "SynoNor.exe"));
				DeteccionInstalacion.Accion accion =
					DeteccionInstalacion.Comparar(instalado, empaquetado);
				string mensaje = DeteccionInstalacion.Mensaje(
					instalado,
					empaquetado,
					accion
				);

				// A newer installed version is only reported; nothing is extracted and the exit
				// code is 0.
				if (accion == DeteccionInstalacion.Accion.VersionAnterior) {
					MessageBox.Show(
						mensaje,
						"Instalación de SynoNor",
						MessageBoxButtons.OK,
						MessageBoxIcon.Information
					);
					return 0;
				}

				if (MessageBox.Show(
					mensaje,
					accion == DeteccionInstalacion.Accion.Actualizar
						? "Actualizar SynoNor"
						: "Instalación de SynoNor",
					MessageBoxButtons.YesNo,
					MessageBoxIcon.Information) != DialogResult.Yes) {
					// Declining returns 1602, a code also accepted below as a clean msiexec
					// finish.
					return 1602;
				}
			}

			// A new GUID per run keeps CreateNew below from meeting an old package; in
			// extract-only mode an existing package in the folder makes it fail and the run return
			// 1.
			carpetaTemporal = soloExtraer
				? Path.GetFullPath(args[1])
				: Path.Combine(
					Path.GetTempPath(),
					"SynoNor-setup-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(carpetaTemporal);

			string paquete = Path.Combine(carpetaTemporal, "SynoNor.Setup.msi");
			using (Stream origen = Assembly.GetExecutingAssembly().GetManifestResourceStream(
				"SynoNor.Setup.msi")) {
				using (FileStream destino = new FileStream(
					paquete,
					FileMode.CreateNew,
					FileAccess.Write,
					FileShare.None)) {
					if (origen == null) {
						throw new InvalidDataException(
							"El instalador no contiene el paquete de SynoNor.");
					}
					byte[] buffer = new byte[64 * 1024];
					int bytes;
					while ((bytes = origen.Read(buffer, 0, buffer.Length)) > 0) {
						destino.Write(buffer, 0, bytes);
					}
				}
			}

			if (soloExtraer) {
				return 0;
			}

			string registro = Path.Combine(carpetaTemporal, "instalacion.log");
			ProcessStartInfo arranque = new ProcessStartInfo(
				Path.Combine(
					Environment.GetFolderPath(Environment.SpecialFolder.System),
					"msiexec.exe"),
				"/i \"" + paquete + "\" /norestart /L*v \"" + registro + "\"");
			arranque.UseShellExecute = false;
			arranque.WorkingDirectory = carpetaTemporal;

			int codigo;
			using (Process proceso = Process.Start(arranque)) {
				proceso.WaitForExit();
				codigo = proceso.ExitCode;
			}

			// Success, success needing a restart, and cancel remove the package, log and folder;
			// other codes keep them so the log named in the error can still be read.
			if (codigo == 0 || codigo == 3010 || codigo == 1602) {
				if (File.Exists(paquete)) {
					File.Delete(paquete);
				}
				if (File.Exists(registro)) {
					File.Delete(registro);
				}
				Directory.Delete(carpetaTemporal);
				carpetaTemporal = null;

				if (codigo == 3010) {
					MessageBox.Show(
						"La instalación terminó. Reinicie Windows cuando pueda.",
						"SynoNor",
						MessageBoxButtons.OK,
						MessageBoxIcon.Information
					);
				}
				return codigo;
			}

			throw new InvalidOperationException(
				"Windows Installer devolvió el código " + codigo + ".\r\nInforme: " + registro
			);
		} catch (Exception ex) {
			// In extract-only mode failures are silent and show only as exit code 1.
			if (!soloExtraer) {
				MessageBox.Show(
					ex.Message,
					"Instalación de SynoNor",
					MessageBoxButtons.OK,
					MessageBoxIcon.Error
				);
			}
			return 1;
		}
	}
}
