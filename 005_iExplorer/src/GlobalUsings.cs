// Names of the older generation that stand for the same types as the newer ones.
global using IEFileSystemItem = iExplorer.FileSystemItem;
global using IENavbarIconType = iExplorer.NavbarIconType;
