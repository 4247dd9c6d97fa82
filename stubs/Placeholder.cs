// Stubs project root; the stand-ins live in the subfolders.
