// Stand-in for Windows' Shell.Application (this machine has no COM): only the members that
// Form1.UnZip and InventarioZip call, opening a ZIP file as a folder and extracting it with
// System.IO.Compression. CreateObject("Shell.Application") finds it by its ProgId.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.InteropServices;

[ProgId("Shell.Application")]
public class ShellApplication {
	// A folder of the disk, or a ZIP file; anything else gives null, as the shell does.
	public ShellFolder NameSpace(object path) {
		string ruta = Convert.ToString(path);
		if (Directory.Exists(ruta)) {
			return new ShellFolder(ruta, null, "");
		}
		return File.Exists(ruta) ? new ShellFolder(ruta, ruta, "") : null;
	}
}

public class ShellFolder {
	readonly string ruta, zip, prefijo;

	internal ShellFolder(string ruta, string zip, string prefijo) {
		this.ruta = ruta;
		this.zip = zip;
		this.prefijo = prefijo;
	}

	// The entries right below this folder of the ZIP; folders that have no entry of their own
	// are found from the paths of the files in them.
	public ShellFolderItems Items() {
		var items = new List<ShellFolderItem>();
		if (zip != null) {
			using (ZipArchive archivo = ZipFile.OpenRead(zip)) {
				foreach (var grupo in archivo.Entries
					.Where(e => e.FullName.Length > prefijo.Length && e.FullName.StartsWith(prefijo, StringComparison.Ordinal))
					.GroupBy(e => e.FullName.Substring(prefijo.Length).Split('/')[0])) {
					bool carpeta = grupo.Any(e => e.FullName.Length > prefijo.Length + grupo.Key.Length);
					items.Add(new ShellFolderItem(zip, prefijo + grupo.Key, carpeta, carpeta ? 0 : grupo.First().Length));
				}
			}
		}
		return new ShellFolderItems(items);
	}

	// Extracts the items, folders with all that they hold, into this folder, replacing what is
	// there; the options of the shell are not needed for that.
	public void CopyHere(object items, object options) {
		foreach (ShellFolderItem item in (IEnumerable)items) {
			int inicio = item.Nombre.LastIndexOf('/') + 1;
			using (ZipArchive archivo = ZipFile.OpenRead(item.Zip)) {
				foreach (ZipArchiveEntry entrada in archivo.Entries) {
					if (entrada.FullName != item.Nombre && !entrada.FullName.StartsWith(item.Nombre + "/", StringComparison.Ordinal)) {
						continue;
					}
					string destino = Path.Combine(ruta, Path.Combine(entrada.FullName.Substring(inicio).Split('/')));
					if (entrada.FullName.EndsWith("/", StringComparison.Ordinal)) {
						Directory.CreateDirectory(destino);
						continue;
					}
					Directory.CreateDirectory(Path.GetDirectoryName(destino));
					entrada.ExtractToFile(destino, true);
				}
			}
		}
	}
}

public class ShellFolderItems : IEnumerable {
	readonly List<ShellFolderItem> items;

	internal ShellFolderItems(List<ShellFolderItem> items) {
		this.items = items;
	}

	public IEnumerator GetEnumerator() {
		return items.GetEnumerator();
	}
}

public class ShellFolderItem {
	internal readonly string Zip, Nombre;
	readonly bool carpeta;
	readonly long tamaño;

	internal ShellFolderItem(string zip, string nombre, bool carpeta, long tamaño) {
		Zip = zip;
		Nombre = nombre;
		this.carpeta = carpeta;
		this.tamaño = tamaño;
	}

	public string Path {
		get { return System.IO.Path.Combine(Zip, Nombre.Replace('/', System.IO.Path.DirectorySeparatorChar)); }
	}

	public bool IsFolder {
		get { return carpeta; }
	}

	public ShellFolder GetFolder {
		get { return carpeta ? new ShellFolder(Path, Zip, Nombre + "/") : null; }
	}

	public long Size {
		get { return tamaño; }
	}
}
