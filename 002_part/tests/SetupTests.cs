/*
 * Runs the built setup program from the test output folder as a child process and checks its exit
 * codes, then calls DeteccionInstalacion directly to check which action a pair of versions
 * selects, how an executable's version is read, and what message each action produces.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Xunit;

public class SetupTests {
	static readonly string Carpeta = AppDomain.CurrentDomain.BaseDirectory;

	/// <summary>
	/// Fails the test if the setup program has not exited within 20 seconds; otherwise returns its
	/// exit code.
	/// </summary>
	static int Ejecutar(string argumentos) {
		var inicio = new ProcessStartInfo(Path.Combine(Carpeta, "SynoNor.Setup.exe"), argumentos) { UseShellExecute = false };
		using (Process setup = Process.Start(inicio)) {
			Assert.True(setup.WaitForExit(20000));
			return setup.ExitCode;
		}
	}

	[Fact]
	public void ExtractOnlyEscribeElPaqueteUnaSolaVez() {
		// A new folder per run under the temp path keeps runs apart; the finally block removes it
		// with its contents.
		string destino = Path.Combine(Path.GetTempPath(), "synonor-setup-" + Guid.NewGuid().ToString("N"));
		try {
			Assert.Equal(0, Ejecutar("--extract-only \"" + destino + "\""));
			var empotrado = new MemoryStream();
			typeof(SetupPackage).Assembly.GetManifestResourceStream("SynoNor.Setup.msi").CopyTo(empotrado);
			Assert.Equal(empotrado.ToArray(), File.ReadAllBytes(Path.Combine(destino, "SynoNor.Setup.msi")));
			// Extracting again into a folder that already holds the package is expected to exit
			// with 1.
			Assert.Equal(1, Ejecutar("--extract-only \"" + destino + "\""));
		} finally {
			Directory.Delete(destino, true);
		}
	}

	[Theory]
	[InlineData(null, "1.1.5.0", "Instalar")]
	[InlineData("1.1.4.9", "1.1.5.0", "Actualizar")]
	[InlineData("1.1", "1.1.0.0", "Reinstalar")]
	[InlineData("1.2", "1.1.5.0", "VersionAnterior")]
	public void CompararElijeLaAccion(string instalada, string paquete, string accion) {
		Assert.Equal(accion, DeteccionInstalacion.Comparar(instalada == null ? null : new Version(instalada), new Version(paquete)).ToString());
	}

	[Fact]
	public void VersionEjecutableLeeSynoNorYRechazaOtroPrograma() {
		Assert.Equal(new Version(SetupPackage.Version), DeteccionInstalacion.VersionEjecutable(Path.Combine(Carpeta, "SynoNor.exe")));
		Assert.Null(DeteccionInstalacion.VersionEjecutable(Path.Combine(Carpeta, "NoExiste.exe")));
		// The setup executable exists but is not the expected program, so it must throw, while a
		// missing file gives null.
		Assert.Throws<InvalidDataException>(() => DeteccionInstalacion.VersionEjecutable(Path.Combine(Carpeta, "SynoNor.Setup.exe")));
	}

	[Fact]
	public void MensajeMuestraAmbasVersionesSegunLaAccion() {
		Version instalada = new Version(1, 1), paquete = new Version(SetupPackage.Version);
		string actualizar = DeteccionInstalacion.Mensaje(instalada, paquete, DeteccionInstalacion.Accion.Actualizar);
		Assert.StartsWith("Hay una nueva versión de SynoNor", actualizar);
		// The installed version 1.1 is expected to appear with all four parts, as 1.1.0.0.
		Assert.Contains("Versión instalada: 1.1.0.0\r\nVersión de este instalador: 1.1.5.0", actualizar);
		Assert.StartsWith("Esta versión de SynoNor ya está instalada.",
			DeteccionInstalacion.Mensaje(paquete, paquete, DeteccionInstalacion.Accion.Reinstalar));
		Assert.Contains("Se conservará la versión instalada.",
			DeteccionInstalacion.Mensaje(new Version(2, 0), paquete, DeteccionInstalacion.Accion.VersionAnterior));
	}
}
