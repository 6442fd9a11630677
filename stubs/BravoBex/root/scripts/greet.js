// A script the runscript command can run: the stand-in host runs a .js function under node.
function Main() { return "Hello from Main" }
function Greet(name) { return "Hello " + name }
function Add(a, b) { return Number(a) + Number(b) }
