/*
 * Finds the highest installed version, from Windows Installer products registered under the
 * upgrade code and from the executable in the fixed destination folder. It turns the comparison of
 * that version with the bundled one into one of four actions and the text shown to the user. Every
 * version is normalized first, so missing parts compare as zero.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

// La versión instalada se toma de los productos MSI registrados con el UpgradeCode
// y del ejecutable presente en la carpeta de destino; gana la más alta.
internal static class DeteccionInstalacion {
	internal enum Accion {
		Instalar,
		Actualizar,
		Reinstalar,
		VersionAnterior
	}

	internal static string CarpetaDestino {
		get {
			// With Windows on C: this gives C:\Program Files (x86)\SynoNor.
			return Path.Combine(
				Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)),
				"Program Files (x86)\\SynoNor");
		}
	}

	/// <summary>
	/// Unset Build and Revision are -1; clamping them to 0 makes 1.1 equal 1.1.0.0.
	/// </summary>
	internal static Version Normalizar(Version version) {
		return new Version(
			version.Major,
			version.Minor,
			Math.Max(0, version.Build),
			Math.Max(0, version.Revision)
		);
	}

	internal static Accion Comparar(Version instalada, Version paquete) {
		if (instalada == null) {
			return Accion.Instalar;
		}
		int diferencia = Normalizar(paquete).CompareTo(Normalizar(instalada));
		return diferencia > 0
			? Accion.Actualizar
			: diferencia == 0
				? Accion.Reinstalar
				: Accion.VersionAnterior;
	}

	internal static Version VersionEjecutable(string path) {
		if (!File.Exists(path)) {
			return null;
		}
		AssemblyName nombre = AssemblyName.GetAssemblyName(path);
		// A file here with another assembly name stops the setup with an error instead of counting
		// as no installation.
		if (!string.Equals(nombre.Name, "SynoNor", StringComparison.OrdinalIgnoreCase)) {
			throw new InvalidDataException("El archivo instalado no corresponde a SynoNor: " + path);
		}
		return Normalizar(nombre.Version);
	}

	internal static Version Buscar(string upgradeCode, string executable) {
		Version actual = VersionEjecutable(executable);
		for (uint indice = 0; ; indice++) {
			// Holds a braced product code GUID, 38 characters, plus the terminating null.
			StringBuilder producto = new StringBuilder(39);
			uint resultado = MsiEnumRelatedProducts(upgradeCode, 0, indice, producto);
			// 259 means there are no more related products, so the highest version seen is
			// returned, or null if neither source had one.
			if (resultado == 259) {
				return actual;
			}
			if (resultado != 0) {
				throw new Win32Exception((int)resultado,
					"No se pudo consultar la instalación de SynoNor.");
			}

			StringBuilder versionTexto = new StringBuilder(64);
			uint tamaño = (uint)versionTexto.Capacity;
			resultado = MsiGetProductInfo(producto.ToString(), "VersionString", versionTexto, ref tamaño);
			// A product that is listed but no longer known is skipped rather than failing the
			// search.
			if (resultado == 1605) { // ERROR_UNKNOWN_PRODUCT
				continue;
			}
			if (resultado != 0) {
				throw new Win32Exception((int)resultado,
					"No se pudo leer la versión instalada de SynoNor.");
			}

			Version registrada = Normalizar(new Version(versionTexto.ToString()));
			if (actual == null || registrada.CompareTo(actual) > 0) {
				actual = registrada;
			}
		}
	}

	internal static string Mensaje(Version instalada, Version paquete, Accion accion) {
		paquete = Normalizar(paquete);
		if (accion == Accion.Instalar) {
			return "Se instalará SynoNor " + paquete + ".\r\n\r\n" +
				"Carpeta: " + CarpetaDestino + "\r\n" +
				"Se creará el acceso directo en el Escritorio para todos los usuarios.\r\n\r\n" +
				"¿Desea continuar?";
		}

		// Comparar gives actions other than Instalar only with a non-null installed version, so
		// Normalizar gets a value here.
		string versiones =
			"Versión instalada: " + Normalizar(instalada) + "\r\n" +
			"Versión de este instalador: " + paquete;
		if (accion == Accion.VersionAnterior) {
			return "Ya tiene instalada una versión más reciente de SynoNor.\r\n\r\n" + versiones +
				"\r\n\r\nSe conservará la versión instalada. Utilice un instalador más reciente.";
		}
		if (accion == Accion.Reinstalar) {
			return "Esta versión de SynoNor ya está instalada.\r\n\r\n" + versiones +
				"\r\n\r\n¿Desea abrir el instalador para reinstalar o realizar mantenimiento?";
		}
		return "Hay una nueva versión de SynoNor disponible para actualizar.\r\n\r\n" + versiones +
			"\r\n\r\nCierre SynoNor en todas las sesiones antes de continuar.\r\n¿Desea actualizar ahora?";
	}

	[DllImport("msi.dll", CharSet = CharSet.Unicode)]
	private static extern uint MsiEnumRelatedProducts(
		string upgradeCode,
		uint reserved,
		uint index,
		StringBuilder productCode);

	[DllImport("msi.dll", CharSet = CharSet.Unicode)]
	private static extern uint MsiGetProductInfo(
		string productCode,
		string property,
		StringBuilder value,
		ref uint size);
}
